/*
 * Sync log entry kinds in two runs, 0 to 10 and then 100 to 102, so no member falls between 10 and
 * 100; Generation is 0 and the default.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum SyncLogType
    {
        Generation = 0,
        Asset = 1,
        AnswerFileCreated = 2,
        AnswerFileDeleted = 3,
        InProgressFileCreated = 4,
        InProgressFileDeleted = 5,
        TaskMetaData = 6,
        TaskAnswers = 7,
        TaskAborted = 8,
        TaskUnlocked = 9,
        TaskCreated = 10,
        GenerationError = 100,
        GenerationCompletedState = 101,
        TaskCreationConflict = 102
    }
}
