/*
 * Models systems made of components, plus component types, as named objects with attachments that
 * write themselves to XML and relink after loading. A system stores its components as Id
 * references and a component stores its type the same way. Loading reads those Ids into new
 * objects that carry only the Id. InitReferences must then run with a dictionary of every loaded
 * object keyed by Id, which swaps in the real instances. The component-to-system link is not
 * written, so Add and InitReferences are where it gets set.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;

namespace PwdiProject
{
    public class ComponentType : NamedWithAttachments
    {
        public ComponentType()
        {
            Attachments = new List<Attachment>();
        }
    }

    /// <summary>
    /// Inside the PwdiProject namespace the simple name System refers to this class, not to the
    /// System namespace.
    /// </summary>
    public class System : NamedWithAttachments, IAssetItem
    {
        [Browsable(false)]
        private List<Component> _components;

        public System()
        {
            _components = new List<Component>();
            Attachments = new List<Attachment>();
        }

        public void Add(Component c)
        {
            _components.Add(c);
            c.ParentSystem = this;
        }

        public void Remove(Component c)
        {
            _components.Remove(c);
        }

        [Browsable(false)]
        public Asset ParentAsset { get; set; }

        [Browsable(false)]
        public IEnumerable<Component> Components
        {
            get { return _components; }
        }

        [Display(ResourceType = typeof(LocalizedString), Name = "Function")]
        public string Function { get; set; }

        public override void ToXmlElement(XmlElement element)
        {
            base.ToXmlElement(element);

            if (_components != null)
            {
                element.AppendCollectionAsRefs(_components, "Component");
            }
            element.SetAttribute("Function", Function);
        }

        public override void FromXmlElement(XmlElement element)
        {
            base.FromXmlElement(element);


            Function = element.GetAttribute("Function");
            // Each entry is a new Component holding only its Id until InitReferences runs.
            _components = element.GetObjectRefs< Component>("Component");
        }

        public override void InitReferences(Dictionary<Guid, NamedObject> objects)
        {
            base.InitReferences(objects);
            // Every stored Id must be in the dictionary and map to a Component, otherwise the
            // lookup or the cast throws.
            _components = _components.InitReferences(objects);
            // ParentSystem is not serialized, so the back link is restored here for each resolved
            // component.
            _components.ForEach(c => c.ParentSystem = this);
        }
    }

    public class Component : NamedWithAttachments
    {
        public Component()
        {
            Attachments = new List<Attachment>();
        }

        public ComponentType Type { get; set; }

        [Browsable(false)]
        public System ParentSystem { get; internal set; }

        public override void ToXmlElement(XmlElement element)
        {
            base.ToXmlElement(element);

            if (Type != null)
            {
                element.AppendObjectAsRef(Type, "Type");
            }
        }

        public override void FromXmlElement(XmlElement element)
        {
            base.FromXmlElement(element);

            Type = element.GetObjectRef<ComponentType>("Type");
        }

        public override void InitReferences(Dictionary<Guid, NamedObject> objects)
        {
            base.InitReferences(objects);
            if (Type != null)
            {
                NamedObject namedObject;
                // A missing Id or an object of another type leaves Type null instead of throwing,
                // unlike the list lookup System uses.
                objects.TryGetValue(Type.Id, out namedObject);
                Type = namedObject as ComponentType;
            }
        }
    }
}
