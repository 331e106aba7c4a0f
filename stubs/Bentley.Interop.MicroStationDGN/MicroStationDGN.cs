// Stand-in for MicroStation's automation interop (Bentley.Interop.MicroStationDGN): the application, its active
// design file, models, elements (text, text node), the selection and element property handlers, held in memory,
// with the members the dependency add-in calls. Whoever stands in for the host fills the design file.
using System.Collections.Generic;
using System.Linq;

namespace Bentley.Interop.MicroStationDGN
{
    /// <summary>The running MicroStation: its active design file and model.</summary>
    public class Application
    {
        public DesignFile ActiveDesignFile { get; set; }

        public ModelReference ActiveModelReference { get; set; }

        /// <summary>How many times all views were redrawn.</summary>
        public int RedrawCount { get; private set; }

        /// <summary>Set once Quit was called.</summary>
        public bool HasQuit { get; private set; }

        public PropertyHandler CreatePropertyHandler(Element element)
        {
            return new PropertyHandler(element);
        }

        public void RedrawAllViews()
        {
            RedrawCount++;
        }

        public void Quit()
        {
            HasQuit = true;
        }
    }

    /// <summary>A design file and its models.</summary>
    public class DesignFile
    {
        public DesignFile(string fullName)
        {
            FullName = fullName;
            Models = new ModelReferences();
        }

        public string FullName { get; private set; }

        public ModelReferences Models { get; private set; }

        public bool IsClosed { get; private set; }

        public void Close()
        {
            IsClosed = true;
        }
    }

    /// <summary>The models of a design file, numbered from 1.</summary>
    public class ModelReferences
    {
        private readonly List<ModelReference> m_models = new List<ModelReference>();

        public int Count
        {
            get { return m_models.Count; }
        }

        public ModelReference this[int index]
        {
            get { return m_models[index - 1]; }
        }

        public ModelReference Add(string name)
        {
            ModelReference model = new ModelReference(name);
            m_models.Add(model);
            return model;
        }
    }

    /// <summary>A model: its elements and which of them are selected.</summary>
    public class ModelReference
    {
        private readonly List<Element> m_elements = new List<Element>();
        private readonly List<Element> m_selected = new List<Element>();

        public ModelReference(string name)
        {
            Name = name;
        }

        public string Name { get; private set; }

        public bool IsActive { get; private set; }

        public Element AddElement(Element element)
        {
            element.ModelReference = this;
            m_elements.Add(element);
            return element;
        }

        public Element GetElementByID64(long id)
        {
            Element element = m_elements.FirstOrDefault(e => e.ID == id);
            if (null == element)
                throw new System.ArgumentException("No element " + id + " in model " + Name + ".");
            return element;
        }

        public ElementEnumerator GetSelectedElements()
        {
            return new ElementEnumerator(m_selected.ToArray());
        }

        public void SelectElement(Element element, bool displayAsSelected)
        {
            if (!m_selected.Contains(element))
                m_selected.Add(element);
        }

        public void UnselectAllElements()
        {
            m_selected.Clear();
        }

        public void Activate()
        {
            IsActive = true;
        }
    }

    /// <summary>Walks a set of elements (Reset, then MoveNext before each Current).</summary>
    public class ElementEnumerator
    {
        private readonly Element[] m_elements;
        private int m_index = -1;

        public ElementEnumerator(Element[] elements)
        {
            m_elements = elements;
        }

        public Element Current
        {
            get { return m_elements[m_index]; }
        }

        public void Reset()
        {
            m_index = -1;
        }

        public bool MoveNext()
        {
            return ++m_index < m_elements.Length;
        }
    }

    /// <summary>An element: its id, its model, and its properties by access string.</summary>
    public class Element
    {
        public Element(long id)
        {
            ID = id;
            Properties = new Dictionary<string, string>();
        }

        public long ID { get; private set; }

        public ModelReference ModelReference { get; internal set; }

        /// <summary>The element's properties: access string to display string.</summary>
        public Dictionary<string, string> Properties { get; private set; }

        public virtual bool IsTextElement()
        {
            return false;
        }

        public virtual bool IsTextNodeElement()
        {
            return false;
        }

        public TextElement AsTextElement()
        {
            return (TextElement)this;
        }

        public TextNodeElement AsTextNodeElement()
        {
            return (TextNodeElement)this;
        }
    }

    /// <summary>A text element.</summary>
    public class TextElement : Element
    {
        public TextElement(long id, string text) : base(id)
        {
            Text = text;
        }

        public string Text { get; set; }

        public override bool IsTextElement()
        {
            return true;
        }
    }

    /// <summary>A text node: lines of text, numbered from 1.</summary>
    public class TextNodeElement : Element
    {
        private readonly string[] m_lines;

        public TextNodeElement(long id, params string[] lines) : base(id)
        {
            m_lines = lines;
        }

        public int TextLinesCount
        {
            get { return m_lines.Length; }
        }

        public string get_TextLine(int line)
        {
            return m_lines[line - 1];
        }

        public override bool IsTextNodeElement()
        {
            return true;
        }
    }

    /// <summary>Reads an element's properties by access string.</summary>
    public class PropertyHandler
    {
        private readonly Element m_element;
        private string m_selected;

        public PropertyHandler(Element element)
        {
            m_element = element;
        }

        public string[] GetAccessStrings()
        {
            return m_element.Properties.Keys.ToArray();
        }

        public bool SelectByAccessString(string accessString)
        {
            m_selected = m_element.Properties.ContainsKey(accessString) ? accessString : null;
            return null != m_selected;
        }

        public string GetDisplayString()
        {
            return null != m_selected ? m_element.Properties[m_selected] : "";
        }
    }
}
