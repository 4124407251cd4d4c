using System;

namespace EvvaVio.CustomAttributes
{
    /// <summary>
    /// Marks a type that ConfigurationProject.ComponentConfiguration registers in the Container.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Interface, Inherited = true)]
    public class ComponentAttribute : Attribute
    {
    }
}
