/*
 * Messenger message carrying a workflow task to launch and its detailed project group.
 * IsBackground is false when the constructor's third argument is omitted. The constructor leaves
 * Sender unset.
 */
using Talrarix.Model.Apis;
using TinyMessenger;

namespace Talrarix.Messages
{
    public class TaskSyncMessage : ITinyMessage
    {
        public object Sender { get; set; }
        public WorkflowTask TaskToLaunch { get; set; }
        public ProjectGroupDetailed LaunchProjectGroup { get; set; }
        public bool IsBackground { get; set; }

        public TaskSyncMessage(WorkflowTask taskToLaunch, ProjectGroupDetailed launchProjectGroup, bool isBackground = false)
        {
            TaskToLaunch = taskToLaunch;
            LaunchProjectGroup = launchProjectGroup;
            IsBackground = isBackground;
        }
    }
}
