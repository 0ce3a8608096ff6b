/*
 * Permission areas with explicit values 0 to 11, and no [Flags] attribute, so OR-ing two values
 * lands on another member; for example, Datasources|Security is 3, which is Groups.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum Permissions
    {
        User = 0,
        Datasources = 1,
        Security = 2,
        Groups = 3,
        Design = 4,
        Publish = 5,
        ContentLibrary = 6,
        Licensing = 7,
        Settings = 8,
        Console = 9,
        Approver = 10,
        Workflow = 11
    }
}
