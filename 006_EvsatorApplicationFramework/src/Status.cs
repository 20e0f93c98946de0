/*
 * Status values pinned to 0, 1, 2 regardless of declaration order.
 */
using System;

namespace Evsator.Application.Framework
{
    [Serializable]
    public enum Status
    {
        Active = 0,
        Inactive = 1,
        Deleted = 2
    }
}
