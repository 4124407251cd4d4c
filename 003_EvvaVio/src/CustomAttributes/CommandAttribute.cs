using System;

namespace EvvaVio.CustomAttributes
{
    /// <summary>
    /// The name under which a client sends a FunctionHandler command.
    /// </summary>
    [AttributeUsage(AttributeTargets.Method)]
    public class CommandAttribute : Attribute
    {
        public string Name { get; }

        public CommandAttribute(string name)
        {
            Name = name;
        }
    }
}
