/*
 * Parameterless marker attribute carrying no data; lacking AttributeUsage, it applies to any
 * target.
 */
using System;

namespace Cyreren.Core.Model
{
    public class NaoPermiteRenomearAttribute : Attribute
    {
        public NaoPermiteRenomearAttribute() { }
    }
}
