/*
 * Builds inline CSS style strings for a MudBlazor grid and table from the font sizes held in
 * _defList, and renders bold group headers at the table size. The per-field cell style callbacks
 * ignore their row and return the same table style, so every column shares one font size. Group
 * headers come from a RenderFragment that wraps the grouping key in a styled span.
 */
namespace belnetor.MdeNext.Server.Pages
{
    using Microsoft.AspNetCore.Components;
    using Microsoft.Extensions.Configuration;
    using MudBlazor.Extensions;
    using MudBlazor;
    using System.Timers;
    using Microsoft.AspNetCore.Components.Web;

    using System.Text.Json;
    using belnetor.MdeNext.Server.Items;

    public partial class Mde_Belegfreigabe
    {
        /// <summary>
        /// Size is read at each call, so a changed GridFontSize applies on the next render; for
        /// example 14 gives "font-size:14px".
        /// </summary>
        private string GridFontStyle() { return "font-size:" + this._defList.GridFontSize + "px"; }
        private string GridBoldFontStyle() { return "font-size:" + this._defList.GridFontSize + "px;font-weight:bold;"; }

        private string TableFontStyle() { return "font-size:" + this._defList.TableFontSize + "px"; }
        private string TableBoldFontStyle() { return "font-size:" + this._defList.TableFontSize + "px;font-weight:bold;"; }
        /// <summary>
        /// The row argument is unused, so every row gets identical styling.
        /// </summary>
        private string? Field1CellStyle(MdeBelegViewItem x) { return TableFontStyle(); }
        private string? Field2CellStyle(MdeBelegViewItem x) { return TableFontStyle(); }
        private string? Field3CellStyle(MdeBelegViewItem x) { return TableFontStyle(); }
        private string? Field4CellStyle(MdeBelegViewItem x) { return TableFontStyle(); }
        private string? Field5CellStyle(MdeBelegViewItem x) { return TableFontStyle(); }
        private string? Field6CellStyle(MdeBelegViewItem x) { return TableFontStyle(); }
        private string? Field7CellStyle(MdeBelegViewItem x) { return TableFontStyle(); }
        private string? Field8CellStyle(MdeBelegViewItem x) { return TableFontStyle(); }
        private string? Field9CellStyle(MdeBelegViewItem x) { return TableFontStyle(); }
        private string? Field10CellStyle(MdeBelegViewItem x) { return TableFontStyle(); }

        // Custom template for group headers
        private RenderFragment GroupHeaderTemplate(GroupDefinition<MdeBelegViewItem> context)
        {
            return builder =>
            {
                // Sequence numbers 0 to 2 are fixed literals so Blazor's diffing can match these
                // frames across renders.
                builder.OpenElement(0, "span");
                builder.AddAttribute(1, "style", TableBoldFontStyle());
                // The grouping key is added as text content.
                builder.AddContent(2, context.Grouping.Key);
                builder.CloseElement();
            };
        }
    }
}
