/*
 * Keeps several wizards per user session, keyed by log GUID, in two session entries. "Wizards"
 * maps each GUID to its WizardSession, and "WizardActivity" maps it to the UTC time it was last
 * used. Every get, store and remove also runs UpdateWizardActivity. That call stamps the current
 * GUID and evicts other wizards that have been idle longer than the session timeout.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Web;
using Cybevex.QAWizard;

namespace Cybevex.Produce
{
    public class WizardStore
    {
        public static WizardSession GetWizardSession(HttpSessionStateBase session, string logGuidString)
        {
            if (session["Wizards"] == null)
            {
                return null;
            }

            Guid logGuid;
            if (!Guid.TryParse(logGuidString, out logGuid))
            {
                return null;
            }

            var wizards = (ConcurrentDictionary<Guid, WizardSession>) session["Wizards"];
            // The sweep runs before the lookup and refreshes this GUID, so a requested wizard is
            // kept even after a long idle while other stale ones are dropped.
            UpdateWizardActivity(session, logGuid);

            return wizards.ContainsKey(logGuid) ? wizards[logGuid] : null;
        }

        public static void SetWizardSession(HttpSessionStateBase session, Guid logGuid, WizardSession wiz)
        {
            ConcurrentDictionary<Guid, WizardSession> wizards;
            ConcurrentDictionary<Guid, DateTime> wizardActivity;

            // The first store creates both dictionaries together, and every other method assumes
            // "WizardActivity" exists whenever "Wizards" does.
            if (session["Wizards"] == null)
            {
                wizards = new ConcurrentDictionary<Guid, WizardSession>();
                wizardActivity = new ConcurrentDictionary<Guid, DateTime>();
                session["Wizards"] = wizards;
                session["WizardActivity"] = wizardActivity;
            }
            else
            {
                wizards = (ConcurrentDictionary<Guid, WizardSession>)session["Wizards"];
                wizardActivity = (ConcurrentDictionary<Guid, DateTime>) session["WizardActivity"];
            }
                
            // An existing entry under the same GUID is replaced, not merged.
            wizards.AddOrUpdate(logGuid, wiz, (key, oldValue) => wiz);
            wizardActivity.AddOrUpdate(logGuid, DateTime.UtcNow, (key, oldValue) => DateTime.UtcNow);

            UpdateWizardActivity(session, logGuid);
        }

        public static void RemoveWizardSession(HttpSessionStateBase session, Guid logGuid)
        {
            DoWizardSessionRemoval(session, logGuid);
        
            UpdateWizardActivity(session, Guid.Empty);
        }

        public static void UpdateWizardActivity(HttpSessionStateBase session, Guid currentLogGuid)
        {
            try
            {
                if (session["Wizards"] == null)
                {
                    return;
                }

                var wizardActivity = (ConcurrentDictionary<Guid, DateTime>)session["WizardActivity"];

                // The keys are copied to a list first, so removals made during the loop do not
                // disturb the iteration.
                var wizardIds = wizardActivity.Keys.ToList();
                for (int i = wizardIds.Count - 1; i >= 0; i--)
                {
                    var id = wizardIds[i];
                    
                    // Timeout is in minutes, so with a 20-minute timeout a wizard idle for 21
                    // minutes is removed and one idle for 19 stays.
                    if (id == currentLogGuid)
                    {
                        wizardActivity[id] = DateTime.UtcNow;
                    }
                    else if (wizardActivity[id].AddMinutes(session.Timeout) < DateTime.UtcNow)
                    {
                        DoWizardSessionRemoval(session, id);
                    }
                }
            }
            catch
            {
                // In case the activity is updated while iterating, ignore the error
                // and wait for the update to activity animmore time.
            }
        }

        private static void DoWizardSessionRemoval(HttpSessionStateBase session, Guid logGuid)
        {
            if (session["Wizards"] == null)
            {
                return;
            }

            var wizards = (ConcurrentDictionary<Guid, WizardSession>) session["Wizards"];

            // Both entries are removed only when the wizard itself is present, which keeps the two
            // dictionaries in step.
            if (wizards.ContainsKey(logGuid))
            {
                WizardSession tempWiz;
                wizards.TryRemove(logGuid, out tempWiz);

                DateTime tempDateTime;
                var wizardActivity = (ConcurrentDictionary<Guid, DateTime>)session["WizardActivity"];
                wizardActivity.TryRemove(logGuid, out tempDateTime);
            }
        }
    }
}
