/*
 * JSON node kinds, numbered 0 (Number) through 5 (RawObject).
 */
using System;

namespace solmetix.Utilities
{
    public enum JsonNodeType
    {
        Number,
        Boolean,
        String,
        Array,
        SubNode,
        RawObject
    }
}
