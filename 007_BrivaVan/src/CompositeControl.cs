/*
 * A web server control whose only declared member is a parameterless constructor.
 */
using System.Web.UI;
using System.Web.UI.WebControls;

namespace BrivaVan
{
    public partial class CompositeControl : WebControl
    {
        /// <summary>
        /// The parameterless base constructor gives the control WebControl's default span tag.
        /// </summary>
        public CompositeControl()
            : base()
        {
        }
    }
}
