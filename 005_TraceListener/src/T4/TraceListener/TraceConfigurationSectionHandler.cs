/*
 * Lets the configuration system build a TraceConfiguration from the section's XML when that
 * section is read through ConfigurationManager.
 */
using System.Configuration;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic;
using System.Xml;

namespace T4.TraceListener
{
    public class TraceConfigurationSectionHandler : IConfigurationSectionHandler
    {
        public TraceConfigurationSectionHandler()
        {
        }

        public object Create(object parent, object configContext, XmlNode section)
        {
            return new TraceConfiguration(section);
        }
    }
}
