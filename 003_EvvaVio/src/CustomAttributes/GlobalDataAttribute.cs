using System;

namespace EvvaVio.CustomAttributes
{
    /// <summary>
    /// A static holder whose properties ConfigurationProject.InitGlobalData fills with new instances.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class)]
    public class GlobalDataAttribute : Attribute
    {
    }
}
