/*
 * Holds the attributes of a parsed markup element. Attribute stores a name, a value and a quote
 * character. AttributeList keeps Attribute objects in an ArrayList in insertion order. Lookups by
 * position return null past the end, and lookups by name compare lowercased names and return the
 * first hit. Set uses the name lookup to update an existing entry or to append a new one.
 */
using System;
using System.Collections;

/**
 * Attribute is a simple attribute holder
 * HTML attributes have only attribute name, but
 * XML attributes can have delimiters, e.g. <hw Sem = '"4.' />; in this case, delim = "'".
 * The ability to keep delimiters is needed to exactly restore the original document
 */
namespace DotNetNuke.Professional.SearchCrawler.SearchSpider {
    public class Attribute : ICloneable {
        char m_delim;
        string m_name;
        string m_value;

        public Attribute(string name, string value, char delim) {
            m_name = name;
            m_value = value;
            m_delim = delim;
        }

        /// <summary>
        /// '\0' is the delimiter stored whenever none is given, both here and in the two-argument
        /// constructor.
        /// </summary>
        public Attribute() : this("", "", '\0') {
        }

        public Attribute(string name, string value) : this(name, value, '\0') {
        }

        public char Delim {
            get { return m_delim; }
            set { m_delim = value; }
        }
        public string Name {
            get { return m_name; }
            set { m_name = value; }
        }
        public string Value {
            get { return m_value; }
            set { m_value = value; }
        }
        public virtual object Clone() {
            return new Attribute(m_name, m_value, m_delim);
        }
    }
}

/** 
 * The list of attributes of an element
 */
namespace DotNetNuke.Professional.SearchCrawler.SearchSpider {
    /// <summary>
    /// Derives from Attribute but starts with an empty name and value of its own; the entries
    /// themselves live in m_list.
    /// </summary>
    public class AttributeList : Attribute {
        protected ArrayList m_list;
        public ArrayList List {
            get { return m_list; }
        }

        public AttributeList() : base("", "") {
            m_list = new ArrayList();
        }

        public int Count {
            get { return m_list.Count; }
        }
        public Attribute this[int index] {
            get
            {
                // An index at or beyond Count yields null rather than an exception, and the name
                // lookup below depends on this to end its scan.
                if (index < m_list.Count) {
                    return m_list[index] as Attribute;
                }
                return null;
            }

        }
        public Attribute this[string index] {
            get
            {
                for (int i = 0; this[i] != null; i++) {
                    // Both names are lowercased before comparing, so "HREF" finds an entry named
                    // "href", and the first match wins.
                    if (this[i].Name.ToLower().Equals(index.ToLower())) {
                        return this[i];
                    }
                }
                return null;
            }
        }

        public override object Clone() {
            AttributeList al = new AttributeList();
            // Each element is cloned, so edits to the copy's attributes do not reach this list.
            for (int i = 0; i < m_list.Count; i++) {
                al.Add(this[i].Clone() as Attribute);
            }
            return al;
        }

        public void Add(Attribute a) {
            m_list.Add(a);
        }

        public void Clear() {
            m_list.Clear();
        }

        public bool IsEmpty() {
            return m_list.Count <= 0;
        }

        /**
         * Sets the name and value of the attribute.
         */
        public void Set(string name, string value) {
            if (name == null) {
                return;
            }
            if (value == null) {
                value = "";
            }

            // Lookup ignores case, so Set("Class", "x") on a list holding "class" changes that
            // entry's value and keeps its stored name and delimiter, instead of adding a second
            // entry.
            Attribute a = this[name];
            if (a == null) {
                a = new Attribute(name, value);
                Add(a);
            }
            else {
                a.Value = value;
            }
        }
    }
}
