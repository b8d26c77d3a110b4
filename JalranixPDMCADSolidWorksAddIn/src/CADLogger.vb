Imports System
Imports Jalranix.Logging
Imports log4net

''' <summary>
''' Extends the PDMLogger
''' </summary>
Public Class CADLogger : Inherits PDMLogger : Implements ICADLog

    Private Shared ReadOnly ThisDeclaringType As Type = GetType(PDMLogger)

    Public Sub New(ByVal logger As log4net.Core.ILogger)

        'Mirror the functionality of the base class
        MyBase.New(logger)

    End Sub

    ''' <summary>
    ''' Start() and End() can be called at the top and bottom of functions
    ''' They automatically put the name of the calling function into the log
    ''' </summary>
    ''' <remarks>For diagnosing unmatched calls in situations where exceptions
    ''' might prevent the call to the End()</remarks>
    Public Sub Start(Optional ByVal Message As String = "") Implements ICADLog.Start

        ' Start and End are checked against the debug level but write at Info level, so nothing is
        ' logged unless debug is enabled.
        If (IsDebugEnabled) Then

            If Message = "" Then
                Info(GetCallingFunction() & " [Start ->]")
            Else
                Info(GetCallingFunction() & " [Start ->]" & vbTab & Message)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Start() and End() can be called at the top and bottom of functions
    ''' They automatically put the name of the calling function into the log
    ''' </summary>
    ''' <remarks>For diagnosing unmatched calls in situations where exceptions
    ''' might prevent the call to the End()</remarks>
    Public Sub [End](Optional ByVal Message As String = "") Implements ICADLog.End

        If (IsDebugEnabled) Then

            If Message = "" Then
                Info(GetCallingFunction() & " [End   <-]")
            Else
                Info(GetCallingFunction() & " [End   <-]" & vbTab & Message)
            End If

        End If

    End Sub

    Private Function GetCallingFunction() As String

        Dim callingClass As String = ""
        Dim callingFunction As String = ""

        Try

            ' Walks outward from the innermost frame. It skips frames of CADLogger itself and the
            ' two error handlers, and stops at the first other method. Example: Foo calls Start,
            ' giving frames GetCallingFunction, Start, Foo, and the result is ".Foo() ".
            Dim st As New System.Diagnostics.StackTrace
            Dim FrameNumber As Integer
            For FrameNumber = 0 To st.FrameCount - 1

                Dim sf As System.Diagnostics.StackFrame = st.GetFrame(FrameNumber)

                Dim mb As Reflection.MethodBase = sf.GetMethod

                If Not mb Is Nothing Then

                    ' With no reflected type there is no class name, so such a frame is never
                    ' skipped as CADLogger.
                    If mb.ReflectedType Is Nothing Then
                        callingClass = ""
                    Else
                        callingClass = mb.ReflectedType.Name
                    End If

                    callingFunction = mb.Name

                    Select Case callingClass
                        Case "CADLogger"
                        Case Else
                            Select Case callingFunction
                                Case "CentralErrorHandler"
                                Case "ModuleErrorHandler"
                                Case Else
                                    Exit For
                            End Select
                    End Select

                End If

            Next FrameNumber

        Catch ex As Exception
            ' Stack inspection errors are logged and swallowed, so Start and End never throw
            ' because of them.
            If IsErrorEnabled Then
                [Error](ex)
            End If
        End Try

        ' Only the method name is returned, without its class. If the stack has no frames the
        ' result is ".() ".
        Return "." & callingFunction & "() "

    End Function

End Class
