Imports Jalranix.PDM.CAD.SolidWorksAddIn

Public Class LoggingTests
    <Fact>
    Public Sub StartAndEndNameTheCallingFunctionThroughLog4net()
        Dim Appender As New log4net.Appender.MemoryAppender
        ' log4net writes to an in-memory appender so the rendered messages can be read back. The
        ' Finally block resets the configuration so later tests log as before.
        log4net.Config.BasicConfigurator.Configure(Appender)
        Try
            Dim Logger As ICADLog = CADLogManager.GetLogger(GetType(LoggingTests))
            Logger.Start("x=1")
            Logger.End()
            Dim Texts = Appender.GetEvents().Select(Function(e) e.RenderedMessage).ToList()
            ' Start writes the calling method's name with "()" and its marker, then a tab and its
            ' argument. End writes the same name with its own marker and no argument.
            Assert.Contains(".StartAndEndNameTheCallingFunctionThroughLog4net()  [Start ->]" & vbTab & "x=1", Texts)
            Assert.Contains(".StartAndEndNameTheCallingFunctionThroughLog4net()  [End   <-]", Texts)
            Assert.IsType(Of CADLogger)(Logger)
        Finally
            log4net.LogManager.ResetConfiguration()
        End Try
    End Sub
End Class
