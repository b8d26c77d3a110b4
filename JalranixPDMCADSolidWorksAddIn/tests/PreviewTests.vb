''' <summary>
''' Previews made when the vault stores a version: parts through the DWF publisher, drawings
''' printed by the PrintDWF.ini beside the add-in.
''' </summary>
Public Class PreviewTests
    ''' <summary>The preview of the first version of a document added through the menu: its pages and sheets lines.</summary>
    Private Shared Function AddedPreview(ByVal S As AddInSession, ByVal Name As String) As String()
        ' "Add Files" stores version 1, whose preview lands in vault\previews as the name plus
        ' ".1.dwf". Only the pages and sheet lines are returned, so any other preview text does
        ' not affect the comparisons.
        S.Run("open " & S.Win(Name), "menu Add Files")
        Dim Lines = File.ReadAllLines(Path.Combine(S.Folder, "vault", "previews", Name & ".1.dwf"))
        Return Lines.Where(Function(l) l.StartsWith("pages:") Or l.StartsWith("sheet ")).ToArray()
    End Function

    <Fact>
    Public Sub CheckingInAPartPublishesItsPreviewThroughTheDwfPublisher()
        Using S As New AddInSession()
            S.WriteDoc("p.sldprt", "property=Desc;Text;x")
            ' Adding stores version 1. Check out, modify, save and check in then store version 2,
            ' so the part's preview is read from p.sldprt.2.dwf.
            S.Run("open " & S.Win("p.sldprt"), "menu Add Files", "menu Check Out", "modify", "save", "menu Check In")
            Assert.Equal("DWF of " & S.Win("p.sldprt") & " (part)" & vbLf,
                         File.ReadAllText(Path.Combine(S.Folder, "vault", "previews", "p.sldprt.2.dwf")))
        End Using
    End Sub

    <Fact>
    Public Sub ADrawingIsPrintedInGroupsByPaperSizeWithTheirSectionsValues()
        Using S As New AddInSession()
            ' S1 and S3 share their second field and print as one group with pages 1,3, and S2
            ' prints alone. The expected output lists the S2 group first and gives each group its
            ' own section's scale and footer.
            S.WriteDoc("d.slddrw", "sheet=S1;8", "sheet=S2;7", "sheet=S3;8")
            Assert.Equal({"pages: 2",
                          "sheet 2 S2: paper A4sizeVertical, printer paper 9, orientation portrait, scale to fit, resolution 300, page setup document, header ""||"", footer ""||""",
                          "pages: 1,3",
                          "sheet 1 S1: paper A3size, printer paper 9, orientation landscape, scale 50, resolution 300, page setup document, header ""||"", footer ""|A3 at half size|""",
                          "sheet 3 S3: paper A3size, printer paper 9, orientation landscape, scale 50, resolution 300, page setup document, header ""||"", footer ""|A3 at half size|"""},
                         AddedPreview(S, "d.slddrw"))
        End Using
    End Sub

    <Fact>
    Public Sub APaperSizeSectionWithoutValuesLeavesItsSheetsToTheGlobalValues()
        Using S As New AddInSession()
            ' This sheet's paper-size section in PrintDWF.ini holds no values, so scale, header
            ' and footer come from the global section: scale to fit and empty header and footer.
            S.WriteDoc("d.slddrw", "sheet=S1;6")
            Assert.Equal({"pages: 1",
                          "sheet 1 S1: paper A4size, printer paper 9, orientation landscape, scale to fit, resolution 300, page setup document, header ""||"", footer ""||"""},
                         AddedPreview(S, "d.slddrw"))
        End Using
    End Sub

    <Fact>
    Public Sub PagesAndASheetNameExcludePatternSelectTheSheets()
        Using S As New AddInSession()
            ' PrintDWF.ini is read from the folder of the add-in's assembly. The test overwrites
            ' that shared file, and the Finally block writes the shipped text back so other tests
            ' see it unchanged.
            Dim Ini = Path.Combine(Path.GetDirectoryName(S.Host.AddIn.GetType().Assembly.Location), "PrintDWF.ini")
            Dim Shipped = File.ReadAllText(Ini)
            Try
                ' Pages=2-4 keeps sheets 2 to 4. The pattern Draft* then drops Draft3, leaving
                ' sheets 2 and 4.
                File.WriteAllLines(Ini, {"[swDwgGlobal]", "Pages=2-4", "SheetNameExcludeString=Draft*"})
                S.WriteDoc("d.slddrw", "sheet=S1;6", "sheet=S2;6", "sheet=Draft3;6", "sheet=S4;6", "sheet=S5;6")
                Dim Preview = AddedPreview(S, "d.slddrw")
                Assert.Equal("pages: 2,4", Preview(0))
                ' Splitting at the colons and taking the first piece keeps only the "sheet N name"
                ' head of each line.
                Assert.Equal({"sheet 2 S2", "sheet 4 S4"}, Preview.Skip(1).Select(Function(l) l.Split(":"c)(0)))
            Finally
                File.WriteAllText(Ini, Shipped)
            End Try
        End Using
    End Sub
End Class
