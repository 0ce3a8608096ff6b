/*
 * Kinds of link target, numbered implicitly from None as 0 to OpenUrl as 8, so inserting a member
 * shifts every later value.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum LinkType
    {
        None,
        LaunchGroupTask,
        LaunchSavedAnswer,
        LaunchHistory,
        LaunchHistoryProject,
        DownloadDocument,
        LaunchNewProject,
        LaunchTask,
        OpenUrl
    }
}
