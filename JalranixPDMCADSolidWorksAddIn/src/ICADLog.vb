''' <summary>
''' Extends the PDM log interface with Start and End calls that each take an optional message.
''' </summary>
Public Interface ICADLog
    Inherits Jalranix.Logging.IPDMLog
#Region "Methods"
    Overloads Sub [Start](Optional ByVal Message As String = "")
    Overloads Sub [End](Optional ByVal Message As String = "")
#End Region
End Interface
