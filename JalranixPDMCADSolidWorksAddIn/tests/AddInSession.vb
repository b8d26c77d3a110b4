''' <summary>
''' The host stand-in with the add-in loaded, over a working folder and a vault of this test's own.
''' Documents are addressed by backslash paths, as the add-in expects them.
''' </summary>
Public Class AddInSession
    Implements IDisposable

    Public ReadOnly Folder As String
    Public ReadOnly Host As SwHost.Host

    Public Sub New(Optional ByVal Vault As String = Nothing, Optional ByVal Load As Boolean = True)
        Folder = Path.Combine(Path.GetTempPath(), "addin" & Guid.NewGuid.ToString("N").Substring(0, 8))
        Directory.CreateDirectory(Folder)
        Environment.SetEnvironmentVariable("PDM_VAULT", If(Vault, Win("vault")))
        Environment.SetEnvironmentVariable("PDM_USER", "tester")
        Host = New SwHost.Host()
        If Load Then Host.Load()
    End Sub

    ''' <summary>The backslash path of a file in the working folder.</summary>
    Public Function Win(ByVal Name As String) As String
        Return Path.Combine(Folder, Name).Replace("/", "\")
    End Function

    Public Sub WriteDoc(ByVal Name As String, ByVal ParamArray Lines() As String)
        File.WriteAllLines(Path.Combine(Folder, Name), Lines.Select(Function(l) l.Replace("$", Folder.Replace("/", "\") & "\")))
    End Sub

    ''' <summary>An assembly a.sldasm of the parts b and c (c excluded from the BOM), and a part e beside them.</summary>
    Public Function WriteAssembly() As String
        WriteDoc("b.sldprt", "summary=Title;Bracket", "property=Material;Text;Steel")
        WriteDoc("c.sldprt", "summary=Title;Bolt")
        WriteDoc("e.sldprt", "summary=Title;Nut")
        WriteDoc("a.sldasm", "component=$b.sldprt", "component=$c.sldprt;excluded", "property=Project;Text;P1", "summary=Title;Frame")
        Return Win("a.sldasm")
    End Function

    ''' <summary>Checks the document out in the vault as the user "other", then logs in again as "tester".</summary>
    Public Sub CheckOutAsAnotherUser(ByVal Name As String)
        Dim PDM = Jalranix.PDM.CAD.SolidWorksAddIn.PsPdmAccessor.GetPsPdmAccessor
        Environment.SetEnvironmentVariable("PDM_USER", "other")
        PDM.Connection.Connect(False)
        PDM.GetDocument(Win(Name)).CheckOut()
        Environment.SetEnvironmentVariable("PDM_USER", "tester")
        PDM.Connection.Connect(False)
    End Sub

    ''' <summary>Runs the commands, answering the vault's dialogs from Answers, and returns all that was printed.</summary>
    Public Function Answer(ByVal Answers As String, ByVal ParamArray Commands() As String) As String
        Dim Out As New StringWriter
        Console.SetIn(New StringReader(Answers))
        For Each Cmd In Commands
            Out.WriteLine(Host.Execute(Cmd))
        Next
        Return Out.ToString
    End Function

    Public Function Run(ByVal ParamArray Commands() As String) As String
        Return Answer("", Commands)
    End Function

    ''' <summary>Runs the commands and returns the errors the add-in logged meanwhile.</summary>
    Public Function Errors(ByVal ParamArray Commands() As String) As String()
        Dim Appender As New log4net.Appender.MemoryAppender
        log4net.Config.BasicConfigurator.Configure(Appender)
        Try
            Run(Commands)
            Return Appender.GetEvents().Where(Function(e) e.Level >= log4net.Core.Level.Error).Select(Function(e) e.RenderedMessage).ToArray()
        Finally
            log4net.LogManager.ResetConfiguration()
        End Try
    End Function

    ''' <summary>The enabled state of a menu item of the active document's menu, as `menus` prints it.</summary>
    Public Function Enabled(ByVal Item As String) As Boolean
        Dim Line = Run("menus").Split({vbLf}, StringSplitOptions.None).Single(Function(l) l.Trim().StartsWith(Item & " ["))
        Return Line.Contains("[enabled]")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Unload()
        Try
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub
End Class
