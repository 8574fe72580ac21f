/*
 * Gives the composite control a single child, a fixed heading written out as raw HTML markup.
 */
using System.Web.UI;

namespace BrivaVan {

  public partial class CompositeControl {
    protected override void CreateChildControls() {
      LiteralControl heading = new LiteralControl("<h1>ASP.NET Control Development in C#</h1>");
      Controls.Add(heading);
    }
  }
}
