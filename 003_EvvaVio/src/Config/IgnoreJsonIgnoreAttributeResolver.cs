/*
 * Contract resolver that makes Newtonsoft.Json include members marked `[JsonIgnore]`: it clears
 * `Ignored` after the base class builds each property.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System.Reflection;

namespace EvvaVio.Config;

public class IgnoreJsonIgnoreAttributeResolver : DefaultContractResolver
{
    protected override JsonProperty CreateProperty(MemberInfo member, MemberSerialization memberSerialization)
    {
        var property = base.CreateProperty(member, memberSerialization);
        property.Ignored = false;
        return property;
    }
}
