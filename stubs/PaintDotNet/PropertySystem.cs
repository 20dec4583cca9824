// Stand-in for the editor's property system (namespaces PaintDotNet.PropertySystem and PaintDotNet.IndirectUI).
using System.Collections.Generic;

namespace PaintDotNet.PropertySystem
{
    /// <summary>An effect's settings: values by property name.</summary>
    public class PropertyCollection
    {
        private readonly Dictionary<string, object> values = new Dictionary<string, object>();

        internal PropertyCollection(object name, object defaultValue)
        {
            values[name.ToString()] = defaultValue;
        }

        private PropertyCollection(Dictionary<string, object> values)
        {
            this.values = new Dictionary<string, object>(values);
        }

        internal PropertyCollection Clone()
        {
            return new PropertyCollection(values);
        }

        internal object Get(string name)
        {
            return values[name];
        }

        internal void Set(string name, object value)
        {
            if (!values.ContainsKey(name)) throw new KeyNotFoundException("No property named " + name);
            values[name] = value;
        }
    }
}

namespace PaintDotNet.IndirectUI
{
    /// <summary>The kinds of control a property can be shown with.</summary>
    public enum PropertyControlType
    {
        Slider,
    }
}
