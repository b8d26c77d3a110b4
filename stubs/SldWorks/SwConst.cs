// Stand-in for the CAD program's constant enums (the members the add-in names, with the values it relies on).
namespace SwConst
{
    public enum swDocumentTypes_e { swDocNONE = 0, swDocPART = 1, swDocASSEMBLY = 2, swDocDRAWING = 3, swDocSDM = 4 }
    /// <summary>
    /// Most enums here name only the few members listed, and the empty error, warning and status
    /// enums name none. The CAD program's enums have more, so any other code passes through as an
    /// unnamed value.
    /// </summary>
    public enum swOpenDocOptions_e { swOpenDocOptions_ReadOnly = 2 }
    public enum swSaveAsOptions_e { swSaveAsOptions_Silent = 1, swSaveAsOptions_SaveReferenced = 4 }
    public enum swFileSaveError_e { }
    public enum swFileSaveWarning_e { }
    public enum swFileLoadError_e { }
    public enum swFileLoadWarning_e { }
    public enum swComponentReloadError_e { }
    public enum swComponentResolveStatus_e { }
    public enum swExternalReferenceStatus_e { }
    public enum swNotifyEntityType_e { swNotifyComponent = 2 }
    public enum swComponentSuppressionState_e { swComponentSuppressed = 0 }
    public enum swFileSaveTypes_e { swFileSave = 1, swFileSaveAs = 2 }
    public enum swFeatMgrPane_e { swFeatMgrPaneBottom = 1 }
    public enum swDisplayMode_e { }
    public enum swDwgPaperSizes_e
    {
        swDwgPaperAsize = 0, swDwgPaperAsizeVertical = 1, swDwgPaperBsize = 2, swDwgPaperCsize = 3,
        swDwgPaperDsize = 4, swDwgPaperEsize = 5, swDwgPaperA4size = 6, swDwgPaperA4sizeVertical = 7,
        swDwgPaperA3size = 8, swDwgPaperA2size = 9, swDwgPaperA1size = 10, swDwgPaperA0size = 11,
        swDwgPapersUserDefined = 12
    }
    public enum swPageSetupInUse_e { swPageSetupInUse_Application = 1, swPageSetupInUse_Document = 2, swPageSetupInUse_DrawingSheet = 3 }
    public enum swPageSetupOrientation_e { swPageSetupOrient_Portrait = 1, swPageSetupOrient_Landscape = 2 }
    public enum swCustomInfoType_e
    {
        swCustomInfoUnknown = 0, swCustomInfoNumber = 3, swCustomInfoDouble = 5, swCustomInfoYesNo = 11,
        swCustomInfoText = 30, swCustomInfoDate = 64
    }
    public enum swSummInfoField_e
    {
        swSumInfoTitle = 0, swSumInfoSubject = 1, swSumInfoAuthor = 2, swSumInfoKeywords = 3, swSumInfoComment = 4,
        swSumInfoSavedBy = 5, swSumInfoCreateDate = 6, swSumInfoSaveDate = 7, swSumInfoCreateDate2 = 8, swSumInfoSaveDate2 = 9
    }
}
