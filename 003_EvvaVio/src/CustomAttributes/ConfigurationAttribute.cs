using System;

namespace EvvaVio.CustomAttributes
{
    /// <summary>
    /// Marks a class that configures the service; the flag tells whether it is the host's own configurer.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class)]
    public class ConfigurationAttribute : Attribute
    {
        public bool IsActive { get; }

        public ConfigurationAttribute(bool isActive)
        {
            IsActive = isActive;
        }
    }
}
