// Stand-in for Microsoft.Practices.Unity.Configuration (not served): reads the "unity" section of a
// config file, <container name="..."><register type="..." mapTo="..." /></container>, and registers its
// type mappings in a container. A container without a name is the default one.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using System.Xml;
using System.Xml.Linq;

namespace Microsoft.Practices.Unity.Configuration
{
    public class UnityConfigurationSection : ConfigurationSection
    {
        public ContainerElementCollection Containers { get; } = new ContainerElementCollection();

        protected override void DeserializeSection(XmlReader reader)
        {
            var section = XElement.Load(reader);
            foreach (var element in section.Elements().Where(e => e.Name.LocalName == "container"))
            {
                var container = new ContainerElement { Name = (string)element.Attribute("name") ?? string.Empty };
                foreach (var register in element.Elements().Where(e => e.Name.LocalName == "register"))
                {
                    container.Registrations.Add(new KeyValuePair<string, string>(
                        (string)register.Attribute("type"), (string)register.Attribute("mapTo") ?? (string)register.Attribute("type")));
                }
                Containers.Add(container);
            }
        }
    }

    public class ContainerElementCollection : List<ContainerElement>
    {
        public ContainerElement Default
        {
            get { return this.FirstOrDefault(c => c.Name.Length == 0); }
        }
    }

    public class ContainerElement
    {
        public string Name { get; set; }

        public List<KeyValuePair<string, string>> Registrations { get; } = new List<KeyValuePair<string, string>>();

        public void Configure(IUnityContainer container)
        {
            foreach (var registration in Registrations)
            {
                container.RegisterType(Type.GetType(registration.Key, true), Type.GetType(registration.Value, true));
            }
        }
    }
}
