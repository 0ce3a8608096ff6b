/*
 * Describes the body of a generate request: options, data-service values, an answer file and named
 * values, with optional workflow routing and scheduling. Every struct-typed field is nullable, so
 * a client can leave it out and null stays distinct from a default value.
 */
using System;
using System.Collections.Generic;

namespace Cybevex.ApiControllers.Models
{
    public class GenerateSchedule
    {
        public string Name { get; set; }
        public DateTime? StartDateTime { get; set; }
    }

    public class GenerateWorkflow
    {
        public string Comment { get; set; }
        /// <summary>
        /// User and group targets each take a nullable Guid, a name, or both.
        /// </summary>
        public Guid? SendToUserGuid { get; set; }
        public string SendToUserName { get; set; }
        public Guid? SendToGroupGuid { get; set; }
        public string SendToGroupName { get; set; }
        public string NextState { get; set; }
    }

    public class GenerateData
    {
        public Guid? DataServiceGuid { get; set; }
        public string Value { get; set; }
    }

    public class GenerateOptions
    {
        public string Version { get; set; }
        public DateTime? GenerationDateTime { get; set; }
        /// <summary>
        /// Three states: true, false, or null when unset.
        /// </summary>
        public bool? Log { get; set; }
    }

    public class PostGenerate
    {
        public GenerateOptions Options { get; set; }
        public GenerateData[] Data { get; set; }
        public string AnswerFile { get; set; }
        /// <summary>
        /// A Dictionary cannot hold duplicate keys.
        /// </summary>
        public Dictionary<string, string> Values { get; set; }
        public GenerateWorkflow Workflow { get; set; }
        public GenerateSchedule Schedule { get; set; }
    }
}
