/*
 * A ComponentAttribute subtype that can mark classes only, not interfaces.
 */
using System;

namespace EvvaVio.CustomAttributes
{
    [AttributeUsage(AttributeTargets.Class)]
    public class ServiceAttribute : ComponentAttribute
    {
    }
}
