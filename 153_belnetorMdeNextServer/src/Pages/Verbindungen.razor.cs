/*
 * Renders the page at /connections, which lists data connections in a grid with a delete button
 * per row and an add button below. OnInitializedAsync copies the connection manager's current
 * values into a private list, and BuildRenderTree draws from that list. A progress spinner is
 * shown while the list is still unassigned. Adding and deleting each go through a modal dialog,
 * change the manager, then rebuild the list so the next render shows the change. Adding is refused
 * with a snackbar error until the manager has a global connection.
 */
using belnetor.Data;
using Microsoft.AspNetCore.Components;
using Microsoft.AspNetCore.Components.Rendering;
using Microsoft.AspNetCore.Components.Web;
using Microsoft.Extensions.Logging;
using MudBlazor;

namespace belnetor.MdeNext.Server.Pages
{
	[Route("/connections")]
	public class Connections : ComponentBase
	{
		[Inject] private ISnackbar Snackbar { get; set; } = default!;
		[Inject] private IDialogService DialogService { get; set; } = default!;
		[Inject] private ILogger<Connections> logger { get; set; } = default!;
		[Inject] private ConnectionsManager ConnectionManager { get; set; } = default!;

		/// <summary>
		/// Holds a snapshot, not a live view; every change to ConnectionManager must be followed by
		/// reassigning this field or the grid shows stale rows.
		/// </summary>
		private IEnumerable<DataConnection> connections = default!;

		protected override void BuildRenderTree(RenderTreeBuilder builder)
		{
			builder.OpenComponent<PageTitle>(0);
			builder.AddAttribute(1, "ChildContent", (RenderFragment)(title => title.AddContent(2, "Connections")));
			builder.CloseComponent();

			builder.OpenComponent<MudText>(3);
			builder.AddAttribute(4, "Typo", Typo.h3);
			builder.AddAttribute(5, "Class", "pl-2");
			builder.AddAttribute(6, "GutterBottom", true);
			builder.AddAttribute(7, "ChildContent", (RenderFragment)(text => text.AddContent(8, "Verbindungen")));
			builder.CloseComponent();

			// Null until OnInitializedAsync assigns it; returning here skips the grid and add
			// button so nothing reads a null list.
			if (connections == null)
			{
				builder.OpenComponent<MudProgressCircular>(9);
				builder.AddAttribute(10, "Color", Color.Default);
				builder.AddAttribute(11, "Indeterminate", true);
				builder.CloseComponent();
				return;
			}

			// Filtering, sorting and grouping are switched off, so rows appear in the order the
			// manager's values enumerate.
			builder.OpenComponent<MudDataGrid<DataConnection>>(12);
			builder.AddAttribute(13, "Items", connections);
			builder.AddAttribute(14, "Filterable", false);
			builder.AddAttribute(15, "SortMode", SortMode.None);
			builder.AddAttribute(16, "Groupable", false);
			builder.AddAttribute(17, "Columns", (RenderFragment)(columns =>
			{
				columns.OpenComponent<PropertyColumn<DataConnection, string>>(18);
				columns.AddAttribute(19, "Property", (System.Linq.Expressions.Expression<Func<DataConnection, string>>)(x => x.Name));
				columns.AddAttribute(20, "Title", "Name");
				columns.CloseComponent();

				columns.OpenComponent<PropertyColumn<DataConnection, string>>(21);
				columns.AddAttribute(22, "Property", (System.Linq.Expressions.Expression<Func<DataConnection, string>>)(x => x.Server));
				columns.AddAttribute(23, "Title", "Server");
				columns.CloseComponent();

				columns.OpenComponent<PropertyColumn<DataConnection, string>>(24);
				columns.AddAttribute(25, "Property", (System.Linq.Expressions.Expression<Func<DataConnection, string>>)(x => x.Database));
				columns.AddAttribute(26, "Title", "Datenbank");
				columns.CloseComponent();

				columns.OpenComponent<PropertyColumn<DataConnection, string>>(27);
				columns.AddAttribute(28, "Property", (System.Linq.Expressions.Expression<Func<DataConnection, string>>)(x => x.User));
				columns.AddAttribute(29, "Title", "Benutzer");
				columns.CloseComponent();

				columns.OpenComponent<TemplateColumn<DataConnection>>(30);
				columns.AddAttribute(31, "CellClass", "d-flex justify-end");
				// The cell template gets a context per row; the delete handler below captures
				// context.Item, so each button deletes its own row's connection.
				columns.AddAttribute(32, "CellTemplate", (RenderFragment<CellContext<DataConnection>>)(context => cell =>
				{
					cell.OpenComponent<MudStack>(33);
					cell.AddAttribute(34, "Row", true);
					cell.AddAttribute(35, "ChildContent", (RenderFragment)(stack =>
					{
						stack.OpenComponent<MudIconButton>(36);
						stack.AddAttribute(37, "Icon", Icons.Material.Filled.Delete);
						stack.AddAttribute(38, "Color", Color.Error);
						stack.AddAttribute(39, "Size", Size.Small);
						// Callbacks created with this as receiver make the component re-render
						// after the handler's task completes, which is what shows the refreshed
						// list.
						stack.AddAttribute(40, "OnClick", EventCallback.Factory.Create<MouseEventArgs>(this, () => DeleteConnection(context.Item)));
						stack.CloseComponent();
					}));
					cell.CloseComponent();
				}));
				columns.CloseComponent();
			}));
			builder.CloseComponent();

			builder.AddMarkupContent(41, "<br>");

			builder.OpenComponent<MudButton>(42);
			builder.AddAttribute(43, "Variant", Variant.Outlined);
			builder.AddAttribute(44, "Color", Color.Primary);
			builder.AddAttribute(45, "Style", "float: right; margin-right:6px");
			builder.AddAttribute(46, "OnClick", EventCallback.Factory.Create<MouseEventArgs>(this, AddConnection));
			builder.AddAttribute(47, "ChildContent", (RenderFragment)(button => button.AddContent(48, "Neu")));
			builder.CloseComponent();
		}

		protected override async Task OnInitializedAsync()
		{
			await base.OnInitializedAsync();

			// Sets the position on the injected snackbar service's configuration, which governs
			// where the error from AddConnection appears.
			Snackbar.Configuration.PositionClass = Defaults.Classes.Position.BottomCenter;
			// ToList copies the values so later changes in the manager do not alter what the grid
			// is enumerating.
			connections = ConnectionManager.DataConnections.Values.ToList();
		}

		/// <summary>
		/// Deletes only after the confirm dialog closes without cancel and returns true; dismissing
		/// it via the close button counts as canceled and changes nothing.
		/// </summary>
		private async Task DeleteConnection(DataConnection connection)
		{
			var parameters = new DialogParameters();
			parameters.Add(nameof(Confirm_Dialog.ContentText), "Möchten sie diese Verbindung wirklich löschen? Dieser Vorgang kann nicht rückgängig gemacht werden.");
			parameters.Add(nameof(Confirm_Dialog.ButtonText), "Löschen");
			parameters.Add(nameof(Confirm_Dialog.Color), Color.Error);

			DialogOptions options = new() { CloseButton = true, MaxWidth = MaxWidth.ExtraSmall };
			var dialog = await DialogService.Show<Confirm_Dialog>("Verbindung löschen", parameters, options).Result;

			if (dialog.Canceled)
				return;

			// The confirm dialog's result data is expected to be a bool; any true value leads to
			// detaching.
			var delete = (bool)dialog.Data;
			if (!delete)
				return;

			// Detach first, then re-snapshot, so the rebuilt list no longer contains the removed
			// connection.
			ConnectionManager.DetachConnection(connection);
			connections = ConnectionManager.DataConnections.Values.ToList();

			logger.LogInformation("Connections: Verbindung {connection} wurde erfolgreich gelöscht.", connection);
		}

		/// <summary>
		/// Guards on the global connection first, so no edit dialog opens when it is null.
		/// </summary>
		private async Task AddConnection()
		{
			if (ConnectionManager.GlobalConnection == null)
			{
				Snackbar.Add("Bitte definieren sie zuerst die globale Verbindung", Severity.Error);
				logger.LogError("Connections: Es wurde keine globale Verbindung definiert.");

				return;
			}

			var options = new DialogOptions { CloseOnEscapeKey = true };
			// Escape closes this dialog as canceled, which returns without changes.
			var dialog = await DialogService.Show<ConnectionEdit_Dialog>("Neue Verbindung", options).Result;

			if (dialog.Canceled)
				return;

			// Any result that is not a DataConnection, null included, is silently ignored.
			if (dialog.Data is not DataConnection newCon)
				return;

			// Attach, then re-snapshot, mirroring the delete path so the new row appears on the
			// next render.
			ConnectionManager.AttachConnection(newCon);
			connections = ConnectionManager.DataConnections.Values.ToList();
			logger.LogInformation("Connections: Neue Verbindung {conn} wurde erfolgreich hinzugefügt.", newCon);
		}
	}
}
