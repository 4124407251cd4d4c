using System;

namespace EvvaVio.CustomAttributes
{
    /// <summary>
    /// A repository interface: the Container resolves it to its single implementation in the same assembly.
    /// </summary>
    [AttributeUsage(AttributeTargets.Interface | AttributeTargets.Class)]
    public class RepositoryAttribute : ComponentAttribute
    {
    }
}
