/*
 * A window that lists the URL configurations from ObvitecAccountLogin.Ref and switches the active
 * one. Loading fills the combo box with configuration names and preselects the current one. Each
 * selection copies that configuration's URLs into the text fields. Saving a different name records
 * whether the login URL changes, closes the window, then calls UseUrls.
 */
using Elnono.Login.Integration;
using Elnono.Login.Settings;
using System;
using System.Linq;
using System.Windows;

namespace Elnono.Login
{
	/// <summary>
	/// Interaction logic for ChangeUrls.xaml
	/// </summary>
	public partial class ChangeUrls : Window
	{
		/// <summary>
		/// Set only on save; true when the chosen configuration's Login differs from the current
		/// one.
		/// </summary>
		public bool ResultChanged { get; private set; }
		/// <summary>
		/// Read once when the window is constructed; later lookups match by Name, so with duplicate
		/// names the first one wins.
		/// </summary>
		private WebUrls[] _urlConfigs = ObvitecAccountLogin.Ref.GetUrlConfigs();
		public ChangeUrls()
		{
			InitializeComponent();
			Loaded += ChangeUrls_Loaded;
		}

		private void ChangeUrls_Loaded(object sender, RoutedEventArgs e)
		{
			foreach (var item in _urlConfigs)
			{
				AvailableEnvironmentsCB.Items.Add(item.Name);
			}
			CurrentEnvironmentLabel.Text = ObvitecAccountLogin.Ref.Urls.Name;
			var currentIndex = AvailableEnvironmentsCB.Items.IndexOf(ObvitecAccountLogin.Ref.Urls.Name);
			// IndexOf gives -1 when the current name is not listed, which leaves nothing selected.
			if (currentIndex >= 0)
			{
				AvailableEnvironmentsCB.SelectedIndex = currentIndex;
			}
		}

		private void AvailableEnvironmentsCB_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
		{
			if (AvailableEnvironmentsCB.SelectedItem == null)
			{
				return;
			}

			var selectedName = AvailableEnvironmentsCB.SelectedItem.ToString();
			var selectedConfig = _urlConfigs.FirstOrDefault(s => s.Name == selectedName);
			if (selectedConfig != null)
			{
				LoginText.Text = selectedConfig.Login;
				IUDText.Text = selectedConfig.ImportUpdatedData;
				PostRequestText.Text = selectedConfig.PostProcessorRequest;
				RenderingText.Text = selectedConfig.RenderingService;
				PayApiText.Text = selectedConfig.PaymentUrls.Api;
				PayWebText.Text = selectedConfig.PaymentUrls.Web;
				LicenseServerText.Text = selectedConfig.LicenseServer;
			}
		}

		private void SaveButton_Click(object sender, RoutedEventArgs e)
		{
			if (AvailableEnvironmentsCB.SelectedItem == null)
			{
				return;
			}
			var selectedName = AvailableEnvironmentsCB.SelectedItem.ToString();

			// Saving the name that is already active does nothing and leaves the window open.
			if (selectedName != ObvitecAccountLogin.Ref.Urls.Name)
			{
				var urls = _urlConfigs.FirstOrDefault(s => s.Name == selectedName);
				// If no configuration matches, urls is null and Login is compared with null.
				ResultChanged = ObvitecAccountLogin.Ref.Urls.Login != urls?.Login;
				Close();
				ObvitecAccountLogin.Ref.UseUrls(selectedName);
			}
		}
	}
}
