/*
 * Strips markup from a string: RemoveHtml replaces every tag in the text given to the constructor
 * with a space, and HTML returns the current text.
 */
using System;

namespace DotNetNuke.Professional.SearchCrawler.SearchSpider {
    internal class RemoveHTMLTagsAuxClass {
        //Removes any HTML tag from the string.
        
       
        public string HTML { 
           get {
               return html;
           }
        }
        string html = "";
        /// <summary>
        /// A tag runs from &lt; to the first &gt; outside single or double quotes, so a quoted
        /// "&gt;" stays inside the tag.
        /// </summary>
        string pattern = "<(?:[^>'\"]|\"[^\"]*\"|'[^']*')*>";
          
        public RemoveHTMLTagsAuxClass (string html) {
            this.html = html;
        }
      
        public void RemoveHtml () {
            System.Text.RegularExpressions.Regex regExp = new System.Text.RegularExpressions.Regex(pattern,System.Text.RegularExpressions.RegexOptions.IgnoreCase|System.Text.RegularExpressions.RegexOptions.Singleline);
            html = regExp.Replace(HTML," ");
        }
    }
}
