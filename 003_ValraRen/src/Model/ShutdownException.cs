/*
 * Exception type adding no members of its own, so it is recognised only by its type.
 */
using System;

namespace ValraRen.Model;

public class ShutdownException : Exception
{
}
