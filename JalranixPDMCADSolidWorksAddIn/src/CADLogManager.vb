' Hands out ICADLog loggers by finding log4net loggers through LoggerManager and wrapping each
' one. Every public overload ends in WrapLogger or WrapLoggers, which ask the shared WrapperMap
' for a logger's wrapper; the map calls WrapperCreationHandler to build a CADLogger when it has
' none. Overloads given no domain or assembly pass on the calling assembly, so the caller's
' repository is used.
Imports System
Imports System.Reflection
Imports log4net
Imports log4net.Appender
Imports log4net.Layout
Imports log4net.Config
Imports log4net.Core
Imports Jalranix.Logging

''' <summary>
''' Provides static functions to create and manage ICADLog objects.
''' </summary>
Public Class CADLogManager

    ''' <summary>
    ''' The private constructor keeps callers from making instances, so the class is used only
    ''' through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

#Region " Miscellaneous Functions "

    Public Shared Function Exists(ByVal Name As String) As ICADLog
        Return Exists(Assembly.GetCallingAssembly(), Name)
    End Function

    Public Shared Function Exists(ByVal Domain As String, ByVal Name As String) As ICADLog
        Return WrapLogger(LoggerManager.Exists(Domain, Name))
    End Function

    Public Shared Function Exists(ByVal Assembly As Assembly, ByVal Name As String) As ICADLog
        Return WrapLogger(LoggerManager.Exists(Assembly, Name))
    End Function

    Public Shared Function GetCurrentLoggers() As ICADLog()
        Return GetCurrentLoggers(Assembly.GetCallingAssembly())
    End Function

    Public Shared Function GetCurrentLoggers(ByVal Domain As String) As ICADLog()
        Return WrapLoggers(LoggerManager.GetCurrentLoggers(Domain))
    End Function

    Public Shared Function GetCurrentLoggers(ByVal Assembly As Assembly) As ICADLog()
        Return WrapLoggers(LoggerManager.GetCurrentLoggers(Assembly))
    End Function

#End Region

#Region " GetLogger Functions "

    ''' <remarks>
    ''' It's the same as GetLogger(Assembly.GetCallingAssembly(), name);
    ''' </remarks>
    Public Shared Function GetLogger(ByVal Name As String) As ICADLog
        Return GetLogger(Assembly.GetCallingAssembly(), Name)
    End Function

    Public Shared Function GetLogger(ByVal Domain As String, ByVal Name As String) As ICADLog
        Return WrapLogger(LoggerManager.GetLogger(Domain, Name))
    End Function

    Public Shared Function GetLogger(ByVal Assembly As Assembly, ByVal Name As String) As ICADLog
        Return WrapLogger(LoggerManager.GetLogger(Assembly, Name))
    End Function

    Public Shared Function GetLogger(ByVal Type As System.Type) As ICADLog
        ' The type's full name becomes the logger name, so this reaches the same logger as
        ' GetLogger(Name) called with that full name.
        Return GetLogger(Assembly.GetCallingAssembly(), Type.FullName)
    End Function

    Public Shared Function GetLogger(ByVal Domain As String, ByVal Type As System.Type) As ICADLog
        Return WrapLogger(LoggerManager.GetLogger(Domain, Type))
    End Function

    Public Shared Function GetLogger(ByVal Assembly As Assembly, ByVal Type As System.Type) As ICADLog
        Return WrapLogger(LoggerManager.GetLogger(Assembly, Type))
    End Function

#End Region

#Region " Private Methods "

    Private Shared Function WrapLogger(ByVal logger As ILogger) As ICADLog
        ' The cast holds because WrapperCreationHandler builds a CADLogger, and CADLogger
        ' implements ICADLog.
        Return CType(sWrapperMap.GetWrapper(logger), ICADLog)
    End Function

    Private Shared Function WrapLoggers(ByVal loggers As ILogger()) As ICADLog()
        Dim result As ICADLog()
        ' ReDim to Length - 1 gives exactly Length slots; for an empty input this is ReDim
        ' result(-1), an empty array, and the loop does not run.
        ReDim result(loggers.Length - 1)
        Dim i As Integer
        For i = 0 To loggers.Length - 1
            result(i) = WrapLogger(loggers(i))
        Next
        Return result
    End Function

    Private Shared Function WrapperCreationHandler(ByVal logger As ILogger) As log4net.Core.ILoggerWrapper
        Return New CADLogger(logger)
    End Function

    ''' <summary>
    ''' Shared initialization runs before any shared method, so the map exists before WrapLogger
    ''' first uses it. WrapperMap reuses the wrapper it made for a logger, so repeated lookups of
    ''' one logger return the same CADLogger.
    ''' </summary>
    Private Shared ReadOnly sWrapperMap As New WrapperMap(AddressOf WrapperCreationHandler)

#End Region

End Class
