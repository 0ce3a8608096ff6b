/*
 * Pairs a recent item's guid with a flag saying whether it is pinned.
 */
using System;

namespace Talrarix.Model
{
    public class RecentItem
    {
        public Guid Id { get; set; }
        public bool IsPinned { get; set; }
    }
}
