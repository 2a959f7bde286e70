namespace SolroTia.MDI.IDSA_LibWrapper
{
    /// <summary>
    /// Texts, formats and control names of the wizard's controls. Members set as a control's Name
    /// hold that control's name.
    /// </summary>
    public static class strings
    {
        public const string CHECK_COOM_IMPORT = "chkImport";
        public const string CHECK_DOWNLOAD = "ckDownload";
        public const string HOURS = " hours";
        public const string HSK_INTERPRET = "lblSleepStudyRules";
        public const string HSK_RETRIEVES = "All recordings on the device are listed. Tick the ones to download as one sleep study.";
        public const string LABEL_END = "End";
        public const string LABEL_RECORDING_DURATION = "lblRecordingDuration";
        public const string LABEL_RECORDING_END_TIME = "lblRecordingEndTime";
        public const string LABEL_RECORDING_START_TIME = "lblRecordingStartTime";
        public const string LBL_STUDY_DURATION = "lblStudyDuration";
        public const string LBL_STUDY_RECORDING_DURATION = "lblStudyRecordingDuration";
        public const string LBL_STUDY_RECORDING_TIMES = "lblStudyRecordingTimes";
        public const string LINK_VIEW_REPORT = "linkViewReport";
        public const string MINUTES = " minutes";
        public const string PICTURE_STUDY_STATUS = "pictureStudyStatus";
        public const string PROGRESS_STUDY_DOWNLOAD = "progressStudyDownload";
        public const string ROOT_SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL = "ucWizardDownloadSleepStudyCriteriaPanel";
        public const string RecordingDateFormat = "MM/dd/yyyy HH:mm:ss";
        public const string RecordingDurationFormat = "{0}:{1:00}:{2:00}";
        public const string SCORE = "Score";
        public const string SOLROTIAUI_UCRECORDING = "ucRecording";
        public const string SOLROTIAUI_UCWIZARDALLRECORDINGSINSTRUCTIONPANEL = "ucWizardAllRecordingsInstructionPanel";
        public const string SOLROTIAUI_UCWIZARDDOWNLOAD = "ucWizardDownload";
        public const string SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL_MAXDURATION_TEXTBOX = "maxDurationTextBox";
        public const string SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL_MINDURATIONTEXTBOX = "minDurationTextBox";
        public const string SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL_TEXTBOX1 = "Keep recordings in one study when the gap is under";
        public const string SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL_TEXTBOX2 = "minutes.";
        public const string SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL_TEXTBOX3 = "Show studies longer than";
        public const string SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL_TEXTBOX4 = "hours and under";
        public const string SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL_TEXTBOX5 = "hours.";
        public const string SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL_TXTMINDURATION = "0";
        public const string SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL_TXTWITHINMINUTES = "txtWithinMinutes";
        public const string SOLROTIAUI_UCWIZARDDOWNLOAD_LBLSTUDY = "lblStudy";
        public const string STUDY_DATE_SEPARATOR = " - ";
        public const string SleepStudyDurationStringFormat = "{0}h {1:00}m {2:00}s";
        public const string StudyDateFormat = "MM/dd/yyyy";
        public const string TXT_DOWNLOAD_PATIENT_FNAME = "txtPatientFName";
        public const string TXT_PATIENT_ID = "txtPatientId";
        public const string TXT_PATIENT_LNAME = "txtPatientLName";
        public const string UNABLE_TO_RETURN_A_RECORD_FOR_THIS_CONTROL = "Unable to return a recording for this control.";
        public const string ultraLabel2 = "Sleep study";
    }
}
