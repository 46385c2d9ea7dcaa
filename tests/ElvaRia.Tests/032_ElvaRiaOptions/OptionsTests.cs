using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using ElvaRia.Components.Configuration;
using ElvaRia.Options;
using ElvaRia.Tests.SharedLibraries;
using Microsoft.Win32;
using Xunit;

namespace ElvaRia.Tests.OptionsPart
{
    /// <summary>A panel for external option trees: keeps its Para pairs; Para fail="yes" makes SaveChanges throw.</summary>
    public class ParamPanel : OptionPanelTemplate
    {
        public Dictionary<string, string> Parameters;
        public int Saves;
        public override void LoadParameters(Dictionary<string, string> parameters) => Parameters = parameters;
        public override void SaveChanges()
        {
            if (Parameters.ContainsKey("fail")) throw new InvalidOperationException("cannot save");
            Saves++;
        }
    }

    /// <summary>
    /// The options dialog opened as 037 opens it (ConfigurationOptionForm(isLibraryServer, defaultPanelName), shown),
    /// on the built-in option tree or on a LibraryOptions.xml beside the assembly; registry values put back after each test.
    /// </summary>
    [Collection("ElvaRia configuration registry")]
    public class OptionsTests : IDisposable
    {
        const string Dvr = @"SOFTWARE\ElvaRia\ElvaRia DVR\Source1";
        const string Panel = "ElvaRia.Tests.OptionsPart.ParamPanel, ElvaRia.Tests";
        readonly RegistrySnapshot _dvr = new RegistrySnapshot(Dvr);
        readonly RegistrySnapshot _library = new RegistrySnapshot(@"SOFTWARE\ElvaRia\Configuration\Library");
        readonly string _external = Path.Combine(Path.GetDirectoryName(typeof(ConfigurationOptionForm).Assembly.Location), "LibraryOptions.xml");
        ConfigurationOptionForm form;

        public void Dispose()
        {
            form?.Dispose();
            File.Delete(_external);
            _dvr.Restore();
            _library.Restore();
        }

        ConfigurationOptionForm Open(bool server, string panel)
        {
            form?.Dispose();
            form = new ConfigurationOptionForm(server, panel);
            form.Show();
            Application.DoEvents();
            return form;
        }

        T Find<T>(Control parent, string name) where T : Control => (T)parent.Controls.Find(name, true).Single();
        TreeView Tree => Find<TreeView>(form, "tvConfigurationOptions");
        Control[] Panels => Find<Panel>(form, "pnlOptionContent").Controls.Cast<Control>().ToArray();
        static string[] Texts(TreeNodeCollection nodes) => nodes.Cast<TreeNode>().Select(n => n.Text).ToArray();

        [Fact]
        public void BuiltInTreeListsThePanelsAndShowsTheFirst()
        {
            Registry.LocalMachine.DeleteSubKeyTree(Dvr, false);
            Open(false, null);

            Assert.Equal("Library Options", form.Text);
            var root = Tree.Nodes.Cast<TreeNode>().Single();
            Assert.True(root.IsExpanded);
            Assert.Equal(new[] { "DVR Preview", "Editor Preview" }, Texts(root.Nodes));
            Assert.IsType<DvrSettingPanel>(Panels.Single());

            Open(false, "Editor Preview");
            Assert.IsType<EditPlayerPreviewSettingPanel>(Panels.Single());
            Open(false, "Network");                          // 037's panel name: no panel node is selected for it
            Assert.Null(Tree.SelectedNode?.Tag);
        }

        [Fact]
        public void ExternalTreeFiltersServerOnlyAndPassesParameters()
        {
            File.WriteAllText(_external, $@"<LibraryOptions name='Test Options'>
  <Category name='Main'>
    <Panel name='Params' class='{Panel}'><Para name='a' value='1' /><Para name='a' value='2' /><Para value='x' /><Para name='b' /></Panel>
    <Panel name='Server' class='{Panel}' serveronly='true' />
    <Category name='Empty'><Panel name='Hidden' class='{Panel}' serveronly='true' /></Category>
  </Category>
  <Category name='ServerOnly' serveronly='true'><Panel name='S' class='{Panel}' /></Category>
</LibraryOptions>");

            Open(false, null);
            Assert.Equal("Test Options", form.Text);
            Assert.Equal(new[] { "Main" }, Texts(Tree.Nodes));
            Assert.Equal(new[] { "Params" }, Texts(Tree.Nodes[0].Nodes));
            Assert.Equal(new Dictionary<string, string> { ["a"] = "1", ["b"] = "" }, ((ParamPanel)Panels.Single()).Parameters);

            Open(true, null);
            Assert.Equal(new[] { "Main", "ServerOnly" }, Texts(Tree.Nodes));
            Assert.Equal(new[] { "Params", "Server", "Empty" }, Texts(Tree.Nodes[0].Nodes));
        }

        [Fact]
        public void OkSavesEveryOpenedPanelUnlessOneFails()
        {
            File.WriteAllText(_external, $@"<LibraryOptions><Category name='Main'>
  <Panel name='One' class='{Panel}'><Para name='id' value='One' /></Panel><Panel name='Two' class='{Panel}'><Para name='id' value='Two' /></Panel><Panel name='Bad' class='{Panel}'><Para name='fail' /></Panel>
</Category></LibraryOptions>");
            Open(false, null);
            Tree.SelectedNode = Tree.Nodes[0].Nodes[1];
            var opened = Panels.Cast<ParamPanel>().ToArray();
            Assert.Equal(2, opened.Length);                  // both kept; only the selected one shows
            Assert.Equal(new[] { "Two" }, opened.Where(p => p.Visible).Select(p => p.Parameters["id"]));

            Find<Button>(form, "btnCancel").PerformClick();
            Assert.True(form.IsDisposed);
            Assert.All(opened, p => Assert.Equal(0, p.Saves));

            Open(false, null);
            Tree.SelectedNode = Tree.Nodes[0].Nodes[1];
            opened = Panels.Cast<ParamPanel>().ToArray();
            Find<Button>(form, "btnOK").PerformClick();
            Assert.True(form.IsDisposed);
            Assert.All(opened, p => Assert.Equal(1, p.Saves));

            Open(false, null);
            Tree.SelectedNode = Tree.Nodes[0].Nodes[2];
            Find<Button>(form, "btnOK").PerformClick();      // the failing panel keeps the dialog open
            Assert.False(form.IsDisposed);
        }

        [Fact]
        public void BadOptionTreesThrow()
        {
            // The tree is built in the form's Load event: its exceptions reach Application.ThreadException.
            var thrown = new List<Exception>();
            ThreadExceptionEventHandler handler = (s, e) => thrown.Add(e.Exception);
            Application.ThreadException += handler;
            try
            {
                File.WriteAllText(_external, "<LibraryOptions><Category name='Main'><Panel name='X' class='ElvaRia.Options.NoSuchPanel' /></Category></LibraryOptions>");
                Open(false, null);
                File.WriteAllText(_external, "<LibraryOptions><Category name='Main'>");
                Open(false, null);
            }
            finally
            {
                Application.ThreadException -= handler;
            }
            Assert.Collection(thrown.Where(e => e is TypeLoadException || e is XmlException), e => Assert.IsType<TypeLoadException>(e), e => Assert.IsType<XmlException>(e));
        }

        [Fact]
        public void DvrPanelShowsAndSavesTheSourceSettings()
        {
            using (var key = Registry.LocalMachine.CreateSubKey(Dvr))
            {
                key.SetValue("VMR", "9");
                key.SetValue("ElecardHA", "0");
            }
            Open(false, "DVR Preview");
            var panel = (DvrSettingPanel)Panels.Single();
            Assert.Equal("VMR9", Find<ComboBox>(panel, "cmbVmr").SelectedItem);
            Assert.False(Find<CheckBox>(panel, "chkElecardHaEnabled").Checked);

            Find<ComboBox>(panel, "cmbVmr").SelectedItem = "VMR7";
            Find<CheckBox>(panel, "chkElecardHaEnabled").Checked = true;
            Find<Button>(form, "btnOK").PerformClick();
            using (var key = Registry.LocalMachine.OpenSubKey(Dvr))
            {
                Assert.Equal("7", key.GetValue("VMR"));
                Assert.Equal("1", key.GetValue("ElecardHA"));
            }
        }

        [Fact]
        public void DvrPanelDefaultsWithoutTheKeyAndRejectsText()
        {
            Registry.LocalMachine.DeleteSubKeyTree(Dvr, false);
            var panel = new DvrSettingPanel();
            panel.LoadParameters(new Dictionary<string, string>());
            Assert.Equal("VMR7", Find<ComboBox>(panel, "cmbVmr").SelectedItem);
            Assert.True(Find<CheckBox>(panel, "chkElecardHaEnabled").Checked);

            using (var key = Registry.LocalMachine.CreateSubKey(Dvr))
                key.SetValue("VMR", "nine");
            Assert.Throws<FormatException>(() => new DvrSettingPanel().LoadParameters(new Dictionary<string, string>()));
            using (var key = Registry.LocalMachine.CreateSubKey(Dvr))
            {
                key.SetValue("VMR", "9");
                key.SetValue("ElecardHA", "on");
            }
            Assert.Throws<FormatException>(() => new DvrSettingPanel().LoadParameters(new Dictionary<string, string>()));
        }

        [Fact]
        public void PreviewPanelShowsAndSavesTheEditorSettings()
        {
            CConfig.Library.VMR = 10;
            CConfig.Library.ElecardHA = 1;
            Open(false, "Editor Preview");
            var panel = (EditPlayerPreviewSettingPanel)Panels.Single();
            Assert.Equal("EVR", Find<ComboBox>(panel, "cmbVmr").SelectedItem);
            Assert.True(Find<CheckBox>(panel, "chkElecardHaEnabled").Checked);

            Find<ComboBox>(panel, "cmbVmr").SelectedItem = "VMR9";
            Find<CheckBox>(panel, "chkElecardHaEnabled").Checked = false;
            Find<Button>(form, "btnOK").PerformClick();
            Assert.Equal(9, CConfig.Library.VMR);
            Assert.Equal(0, CConfig.Library.ElecardHA);

            CConfig.Library.VMR = 8;                          // no VmrVersion: nothing selected, OK still saves
            Open(false, "Editor Preview");
            Find<CheckBox>(Panels.Single(), "chkElecardHaEnabled").Checked = true;
            Find<Button>(form, "btnOK").PerformClick();
            Assert.True(form.IsDisposed);
            Assert.Equal((8, 1), (CConfig.Library.VMR, CConfig.Library.ElecardHA));
        }
    }
}
