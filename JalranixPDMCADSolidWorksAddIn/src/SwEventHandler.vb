' Defines the base type for the add-in's SolidWorks event handlers. Subclasses override Init,
' AttachEventHandlers and DetachEventHandlers, and they share a callbacks object through the
' Callbacks property.
Imports SldWorks
Imports Jalranix.PDM.Addins.logger
Imports Jalranix.PDM.Addins.Logging
Imports Jalranix.PDM.TypeLibrary

Friend MustInherit Class SwEventHandler

    Private Shared MyLogger As ICADLog = CADLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    Protected UserAddIn As PsSwAddIn
    Protected SwCallbacks As SwCallbacks = Nothing

#Region " methods - event attachments "

    ''' <summary>
    ''' Left empty, these functions return False, so a subclass that does not override one reports
    ''' failure.
    ''' </summary>
    Public Overridable Function Init(ByVal AddIn As PsSwAddIn, ByVal EventsApp As SldWorks.SldWorks, ByVal Model As SwModelDocWrapper, ByVal PDMDocument As IDocument) As Boolean
    End Function

    Public Overridable Function AttachEventHandlers() As Boolean
    End Function

    Public Overridable Function DetachEventHandlers() As Boolean
    End Function


#End Region

    Public Overridable Property Callbacks() As SwCallbacks
        Get
            Return Me.SwCallbacks
        End Get
        Set(ByVal Value As SwCallbacks)
            Me.SwCallbacks = Value
        End Set
    End Property


End Class
