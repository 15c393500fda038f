// Stand-in for the platform's taxonomy Term: a tag with its child terms.
using System;
using System.Collections.Generic;

namespace DotNetNuke.Entities.Content.Taxonomy
{
    [Serializable]
    public partial class Term
    {
        public Term()
        {
            ChildTerms = new List<Term>();
        }

        public string Name { get; set; }
        public List<Term> ChildTerms { get; set; }
    }
}
