/*
 * Shows a message dialog with a single button, for use through MudBlazor's dialog service. The
 * text, button label and button colour come in as parameters. The hosting dialog instance is
 * received as a cascading value. Clicking the button cancels that instance, so the caller's
 * awaited result always reports Canceled.
 */
using Microsoft.AspNetCore.Components;
using Microsoft.AspNetCore.Components.Rendering;
using Microsoft.AspNetCore.Components.Web;
using MudBlazor;

namespace belnetor.MdeNext.Server.Pages
{
	public class Info_Dialog : ComponentBase
	{
		[CascadingParameter]
		private MudDialogInstance MudDialog { get; set; } = default!;

		[Parameter] public string ContentText { get; set; } = default!;
		[Parameter] public string ButtonText { get; set; } = default!;
		[Parameter] public Color Color { get; set; }

		protected override void BuildRenderTree(RenderTreeBuilder builder)
		{
			// The sequence numbers are fixed constants per source position, so Blazor's diffing
			// can match elements between renders.
			builder.OpenComponent<MudDialog>(0);
			builder.AddAttribute(1, "DialogContent", (RenderFragment)(content =>
			{
				content.OpenComponent<MudText>(2);
				content.AddAttribute(3, "ChildContent", (RenderFragment)(text => text.AddContent(4, ContentText)));
				content.CloseComponent();
			}));
			builder.AddAttribute(5, "DialogActions", (RenderFragment)(actions =>
			{
				actions.OpenComponent<MudButton>(6);
				actions.AddAttribute(7, "Color", Color);
				actions.AddAttribute(8, "Variant", Variant.Filled);
				actions.AddAttribute(9, "OnClick", EventCallback.Factory.Create<MouseEventArgs>(this, Cancel));
				actions.AddAttribute(10, "ChildContent", (RenderFragment)(button => button.AddContent(11, ButtonText)));
				actions.CloseComponent();
			}));
			builder.CloseComponent();
		}

		/// <summary>
		/// Closes the dialog through Cancel rather than returning data, so callers cannot tell a
		/// button click from dismissal.
		/// </summary>
		private void Cancel()
		{
			MudDialog.Cancel();
		}
	}
}
