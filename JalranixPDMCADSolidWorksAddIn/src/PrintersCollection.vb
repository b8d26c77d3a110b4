''' <summary>
''' The installed printers, one PrinterSettings each; empty where there are none.
''' </summary>
Public Class PrintersCollection
    Inherits List(Of System.Drawing.Printing.PrinterSettings)

    Public Sub New()
        For Each Name As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
            Dim Settings As New System.Drawing.Printing.PrinterSettings
            Settings.PrinterName = Name
            Add(Settings)
        Next
    End Sub
End Class
