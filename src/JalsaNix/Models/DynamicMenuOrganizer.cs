/*
 * Keeps one flat list of menu entries, each tagged with a parent menu name, and exposes each menu
 * by filtering that list. The constructor seeds the built-in entries, which are wired to commands
 * on the main view model. Later entries arrive through Add, which places File and Tools entries
 * relative to an existing entry and appends the rest. A language-change message first asks each
 * plugin instance to set up its captions, then re-reads every entry's caption: from resources for
 * keyed entries and from plugin metadata for the others.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using JalsaNix.Helpers;
using JalsaNix.Localization;
using JalsaNix.ViewModels;
using JalsaNix.ViewModels.Messages;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Messaging;

namespace JalsaNix.Models
{
	public class DynamicMenuOrganizer : ObservableObject
	{
		#region Fields
		/// <summary>
		/// The four names IsValidParentMenu accepts.
		/// </summary>
		static string[] validParentMenu = new string[] { "File", "Tools", "Plugins", "Help" };
		#endregion

		#region Properties
		/// <summary>
		/// Single backing list for all menus; its order sets the display order within each parent
		/// menu, because the filtering properties keep it.
		/// </summary>
		ObservableCollection<DynamicMenuItem> items;

		public ObservableCollection<DynamicMenuItem> FileMenuItems
		{
			// Each read builds a new filtered copy, so entries added later show up only when the
			// property is read again.
			get { return new ObservableCollection<DynamicMenuItem>(this.items.Where(i => i.ParentMenu.Equals("File"))); }
		}

		public ObservableCollection<DynamicMenuItem> ToolsMenuItems
		{
			get { return new ObservableCollection<DynamicMenuItem>(this.items.Where(i => i.ParentMenu.Equals("Tools"))); }
		}

		public ObservableCollection<DynamicMenuItem> HelpMenuItems
		{
			get { return new ObservableCollection<DynamicMenuItem>(this.items.Where(i => i.ParentMenu.Equals("Help"))); }
		}

		public ObservableCollection<DynamicMenuItem> PluginsMenuItems
		{
			get { return new ObservableCollection<DynamicMenuItem>(this.items.Where(i => i.ParentMenu.Equals("Plugins"))); }
		}
		#endregion

		public DynamicMenuOrganizer(MainViewModel viewmodel)
		{
			this.items = new ObservableCollection<DynamicMenuItem>();

			// The order of these calls sets the starting indexes that Add relies on: File holds
			// InstallPlugin at 0 through Exit at 3, Tools holds OpenFlightsFolder at 4 through
			// Settings at 7, and the Help entries follow.
			items.Add(new DynamicMenuItem(null, "InstallPlugin", viewmodel.InstallPluginCommand)
			{
				Caption = Translations.InstallPlugin,
				ParentMenu = "File"
			});

			items.Add(new DynamicMenuItem(null, "ConfigureContest", viewmodel.ConfigureContestCommand)
			{
				Caption = Translations.ConfigureContest,
				ParentMenu = "File"
			});

			items.Add(new DynamicMenuItem(null, "CheckServer", viewmodel.CheckTimerCommand)
			{
				Caption = Translations.CheckServer,
				ParentMenu = "File"
			});

			items.Add(new DynamicMenuItem(null, "Exit", viewmodel.ExitCommand)
			{
				Caption = Translations.Exit,
				ParentMenu = "File"
			});

			items.Add(new DynamicMenuItem(null, "OpenFlightsFolder", viewmodel.OpenFlightsFolderCommand)
			{
				Caption = Translations.OpenFlightsFolder,
				ParentMenu = "Tools"
			});

			items.Add(new DynamicMenuItem(null, "OpenPluginsFolder", viewmodel.OpenPluginsFolderCommand)
			{
				Caption = Translations.OpenPluginsFolder,
				ParentMenu = "Tools"
			});

			items.Add(new DynamicMenuItem(null, "OpenRoster", viewmodel.OpenRosterCommand)
			{
				Caption = Translations.OpenRoster,
				ParentMenu = "Tools"
			});

			items.Add(new DynamicMenuItem(null, "Settings", viewmodel.SettingsCommand)
			{
				Caption = Translations.Settings,
				ParentMenu = "Tools"
			});

			items.Add(new DynamicMenuItem(null, "OfficialWebsite", viewmodel.OpenWebsiteCommand)
			{
				Caption = Translations.OfficialWebsite,
				ParentMenu = "Help"
			});

			items.Add(new DynamicMenuItem(null, "FacebookPage", viewmodel.OpenFacebookPageCommand)
			{
				Caption = Translations.FacebookPage,
				ParentMenu = "Help"
			});

			items.Add(new DynamicMenuItem(null, "CheckUpdates", viewmodel.CheckUpdatesCommand)
			{
				Caption = Translations.CheckUpdates,
				ParentMenu = "Help"
			});

			items.Add(new DynamicMenuItem(null, "SimConnectUrlInfo", viewmodel.OpenSimConnectInfoCommand)
			{
				Caption = Translations.SimConnectUrlInfo,
				ParentMenu = "Help"
			});

			items.Add(new DynamicMenuItem(null, "About", viewmodel.AboutCommand)
			{
				Caption = Translations.About,
				ParentMenu = "Help"
			});

			// Every ChangeLanguageMessage sent through the default messenger refreshes all entries
			// held at that moment, including ones added later through Add.
			Messenger.Default.Register<ChangeLanguageMessage>(this, (m) =>
			{
				// notify all plugins that language has changed
				PluginsHelper.PluginEngine.PluginInstances.ForEach(p => p.SetupCaption());

				// notify all listening ViewModel
				foreach (var menu in items)
				{
					if (!string.IsNullOrEmpty(menu.TranslationKey))
					{
						// Keyed entries take the resource string for the current culture; only
						// this branch raises property change notifications explicitly.
						menu.Caption = JalsaNix.Localization.Translations.ResourceManager.GetString(menu.TranslationKey);
						menu.RaisePropertiesChanged();
					}
					else
						menu.Caption = menu.Metadata.DisplayName;
				}
			});
		}

		/// <summary>
		/// Placement depends only on ParentMenu; Help, Plugins and any other value are appended at
		/// the end.
		/// </summary>
		public void Add(DynamicMenuItem menu)
		{
			switch (menu.ParentMenu)
			{
				case "File":
					// With Exit at position 3, the new entry is inserted at 2.
					items.Insert(getIndex("Exit") - 1, menu);
					break;
				case "Tools":
					// Settings starts at index 7, so the first added Tools entry goes to 6, ahead
					// of OpenRoster; a second one then goes to 7, between the first and
					// OpenRoster.
					items.Insert(getIndex("Settings") - 1, menu);
					break;
				default:
					items.Add(menu);
					break;
			}
		}

		public static bool IsValidParentMenu(string name)
		{
			// Enumerable.Contains uses default string equality, so a null name or a differently
			// cased name returns false.
			return validParentMenu.Contains(name);
		}

		private int getIndex(string translationKey)
		{
			// Falls back to 1 when no entry has the key, so callers that subtract one insert at
			// the front.
			int posIdx = 1;
			// The first match wins, so the result is the index of the earliest entry with this
			// key.
			var posElement = items.FirstOrDefault(i => i.TranslationKey.Equals(translationKey));
			if (posElement != null)
				posIdx = items.IndexOf(posElement);
			return posIdx;
		}
	}
}
