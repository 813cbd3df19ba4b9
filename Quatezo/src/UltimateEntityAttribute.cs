using System;

/// <summary>
/// Marks enum members and methods whose names must be kept as written: several members are looked
/// up by name through reflection (the method lists and their ValidateMethods checks). It carries no
/// data and nothing reads it.
/// </summary>
[AttributeUsage(AttributeTargets.All, Inherited = false)]
internal sealed class UltimateEntityAttribute : Attribute
{
}
