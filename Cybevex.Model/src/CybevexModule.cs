/*
 * Names a fixed set of module identifiers, each pinned to an explicit integer code, so a member
 * keeps its number wherever it is listed; the listing order is not numeric order. The enum is
 * marked Serializable.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum CybevexModule
    {
        /// <summary>
        /// No member has the value 0, so default(CybevexModule) or an unset field holds a value
        /// with no name, and ToString on it returns "0".
        /// </summary>
        Analytics = 1003,
        TemporaryUserSave = 1004,
        RunActionButton = 1005,
        UnlimitedAnonymousProjects = 1501,
        UnlimitedInternalProjects = 1701,
        UnlimitedNamedUsers = 1901,
        SupportContract = 2001,
        EmailApproval = 2008,
        PushNotification = 2353,
        ContentLibrary = 2628,
        Workflow = 5236,
        Contacts = 6889,

        CustomProvisionTenant = 1001,
        CustomImportProjectToTenant = 1002,
        CreateLicense = 2005,
        TIBCO = 1320,
        WacomSignature = 2906,
        TRIM = 4141,
        SharePoint = 6123,
        DocuShare = 9000,
        FormSummaryQuestion = 9001,
        DocuSign = 9004,
        Summary = 4723,
        PdfStitch = 7823,
        QAWeb = 1006,
        LicenseDesktopClient = 3601,
        AnalyticsReports = 3602,
        InteractionLog = 3603,
        PublicLinks = 3604,
        UsageTrackingLocation = 3605,
        Standard = 3606,
        WorkflowTaskManagement = 3607,
        ProduceDelegation = 3608,
        TemporaryUsers = 3609,
        ResponseMetadata = 3610
    }
}
