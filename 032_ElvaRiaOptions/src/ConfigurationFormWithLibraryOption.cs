using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;
using System.IO;
using System.Reflection;

namespace ElvaRia.Options
{
    /// <summary>
    /// Describes one tree node's panel: the type from the XML class attribute, its Para pairs, and
    /// the instance, created on first activation and reused afterwards.
    /// </summary>
    class PanelData
    {
        public Type Type { get; set; }
        public Dictionary<string, string> Parameters { get; set; }
        public IOptionPanel Instance { get; set; }
    }

    /// <summary>
    /// Builds the option tree from XML on load and shows one panel at a time in pnlOptionContent.
    /// Elements marked serveronly="true" appear only when the form is built for the library server.
    /// </summary>
    public class ConfigurationFormWithLibraryOption : ConfigurationFormBase
    {
        private const string DEFAULT_EXTERNAL_XML_FILE_NAME = "LibraryOptions.xml";
        
        /// <summary>
        /// Indicate if this form is for Library Server side use.
        /// </summary>
        private bool isLibSvr;
        
        private string firstSelectedPanelName;

        public ConfigurationFormWithLibraryOption()
            : this(false)
        {
        }

        public ConfigurationFormWithLibraryOption(bool isLibraryServer)
        {
            InitializeComponent();
            isLibSvr = isLibraryServer;
            firstSelectedPanelName = null;
        }

        /// <summary>
        /// defaultPanelName is matched against node text, which comes from the name attribute. Null
        /// or empty selects the first panel node.
        /// </summary>
        public ConfigurationFormWithLibraryOption(bool isLibraryServer, string defaultPanelName)
        {
            InitializeComponent();
            isLibSvr = isLibraryServer;
            firstSelectedPanelName = defaultPanelName;
        }

        #region Event Handlers ===================================

        #region Window Events
        private void ConfigurationFormWithLibraryOption_Load(object sender, EventArgs e)
        {
            // In the designer no XML is read and no panel types are resolved.
            if (DesignMode)
                return;

            BuildOptionTree();
            // Setting SelectedNode raises AfterSelect, which shows the panel. If no node matches,
            // nothing is selected and the content area stays empty.
            SelectFirstAvailablePanel(this.tvConfigurationOptions.Nodes);
        }
        #endregion

        #region TreeView Events
        private void tvConfigurationOptions_AfterSelect(object sender, TreeViewEventArgs e)
        {
            // A category node with no panel of its own shows the first panel found beneath it,
            // depth first.
            ActivateFirstAvailablePanel(e.Node);
        }
        #endregion
        #endregion

        #region Private Methods ---------------------
        /// <summary>
        /// The panel type must be a Control with a parameterless constructor that implements
        /// IOptionPanel. It is created once, given its parameters and cached, so edits survive
        /// switching nodes until OK is pressed.
        /// </summary>
        private void ActivateOptionPanel(PanelData panelData)
        {
            Control activePanel = null;
            IOptionPanel optionPanel = null;

            // check if the panel is already created, we save the time to instantiate it again
            if (panelData.Instance != null)
            {
                activePanel = panelData.Instance as Control;
            }
            else
            {
                activePanel = Activator.CreateInstance(panelData.Type) as Control;
                activePanel.Anchor = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right | AnchorStyles.Top;
                // Only panels added here are saved on OK, so panels that were never opened are
                // never asked to save.
                this.pnlOptionContent.Controls.Add(activePanel);
                optionPanel = activePanel as IOptionPanel;
                optionPanel.LoadParameters(panelData.Parameters);
                panelData.Instance = optionPanel;
            }

            if (activePanel != null)
            {
                // Only the active panel stays visible. The others are hidden but kept, so their
                // unsaved state remains.
                foreach (Control c in pnlOptionContent.Controls)
                {
                    if (c == activePanel)
                    {
                        c.BringToFront();
                        if (!c.Visible)
                            c.Visible = true;
                    }
                    else
                    {
                        // put the inactive panel to background or
                        // just hide it makes little difference
                        if (c.Visible)
                            c.Visible = false;
                    }
                }
            }
        }


        /// <summary>
        /// Select tree node.
        /// If firstSelectedPanelName is specified, select this node.
        /// If not, select the first tree node of PanelType.
        /// </summary>
        /// <param name="availableNodes">Tree nodes.</param>
        private bool SelectFirstAvailablePanel(TreeNodeCollection availableNodes)
        {
            if (availableNodes == null)
            {
                return false;
            }

            foreach (TreeNode node in availableNodes)
            {
                if (node.Tag != null && node.Tag is PanelData)
                {
                    // When a name is given, a non-matching panel node is skipped together with its
                    // children. Only nodes without a panel are searched deeper.
                    if (!string.IsNullOrEmpty(firstSelectedPanelName)
                        && node.Text != firstSelectedPanelName)
                    {
                        continue;
                    }
                    this.tvConfigurationOptions.SelectedNode = node;
                    return true;
                }
                if (SelectFirstAvailablePanel(node.Nodes))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Locate and activate the first available panel to be displayed
        /// in the content part of the form.
        /// </summary>
        private bool ActivateFirstAvailablePanel(TreeNode targetNode)
        {
            if (targetNode == null)
                return false;

            if (targetNode.Tag != null && targetNode.Tag is PanelData)
            {
                ActivateOptionPanel((PanelData)targetNode.Tag);
                return true;
            }

            foreach (TreeNode node in targetNode.Nodes)
            {
                if (ActivateFirstAvailablePanel(node))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Get option explorer tree xml doc.
        /// If LibraryOptions.xml presents, get option xml from that external file.
        /// Else, get option xml from resource.
        /// When we need to modify some config, modify this method instead of BuildOptionTree method.
        /// </summary>
        /// <returns>Option explorer tree xml doc.</returns>
        protected virtual XmlDocument GetOptionXmlDocument()
        {
            // The directory of this assembly, not the working directory, so the file is found
            // however the program is started.
            string optionXmlFilePath = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), DEFAULT_EXTERNAL_XML_FILE_NAME);
            XmlDocument optionXmlDoc = new XmlDocument();
            // With no resolver, external DTDs and entities referenced by the file are not fetched.
            optionXmlDoc.XmlResolver = null;
            if (File.Exists(optionXmlFilePath))
            {
                // Malformed XML in the external file throws here; the built-in resource is used
                // only when the file is absent.
                optionXmlDoc.Load(optionXmlFilePath);
            }
            else
            {
                optionXmlDoc.LoadXml(Properties.Resources.LibraryOptions);
            }


            return optionXmlDoc;
        }

        private void BuildOptionTree()
        {
            // read config file into memory first
            XmlDocument optionXmlDoc = null;
            // Clear first so a rebuild does not duplicate nodes.
            this.tvConfigurationOptions.Nodes.Clear();
            optionXmlDoc = GetOptionXmlDocument();

            if (optionXmlDoc == null)
            {
                return;
            }

            LoadFormSettings(optionXmlDoc);
            //start of parsing nodes
            XmlNodeList nlistRootCategories = optionXmlDoc.SelectNodes("//LibraryOptions/Category");
            foreach (XmlElement catNode in nlistRootCategories)
            {
                TreeNode rootNode = CreateTreeNode(catNode);
                if (rootNode != null)
                {
                    BuildOptionSubtrees(rootNode, catNode);

                    // Root categories are added even with no children, unlike nested categories.
                    this.tvConfigurationOptions.Nodes.Add(rootNode);

                    if (ExpandNode(rootNode, catNode))
                        rootNode.Expand();
                }
            }
        }

        /// <summary>
        /// Create the child tree nodes of the parent node passed in
        /// from the child elements of the parent setting element.
        /// </summary>
        /// <param name="parentNode"></param>
        /// <param name="parentElement"></param>
        private void BuildOptionSubtrees(TreeNode parentNode, XmlElement parentElement)
        {
            // CreateTreeNode runs for every child element, so a class attribute on any of them
            // must name a loadable type or loading throws.
            foreach (XmlElement element in parentElement.SelectNodes("./*"))
            {
                TreeNode treeNode = CreateTreeNode(element);
                if (treeNode != null)
                {
                    if (element.Name == "Category")
                    {
                        // Children are built before the empty check, so a category with no
                        // remaining children, none at all or all filtered out, is dropped.
                        BuildOptionSubtrees(treeNode, element);
                        if (treeNode.Nodes.Count > 0)
                        {
                            parentNode.Nodes.Add(treeNode);
                        }

                        if (ExpandNode(treeNode, element))
                            treeNode.Expand();
                    }
                    else if (element.Name == "Panel")
                    {
                        if (isLibSvr || element.GetAttribute("serveronly") != @"true")
                            parentNode.Nodes.Add(treeNode);
                    }
                }
            }
        }

        private TreeNode CreateTreeNode(XmlElement nodeElement)
        {
            // Only the exact lowercase value "true" hides an element. For a category, the whole
            // subtree is skipped off the library server.
            string serveronly = nodeElement.GetAttribute("serveronly");
            if (!string.IsNullOrEmpty(serveronly)
                && serveronly == "true"
                && !isLibSvr)
                return null;

            return new TreeNode()
            {
                Text = nodeElement.GetAttribute("name"),
                Tag = GetPanelData(nodeElement)
            };
        }

        private PanelData GetPanelData(XmlElement sourceElement)
        {
            // With throwOnError true, a class name that cannot be loaded throws TypeLoadException.
            // A name without an assembly is looked up only in the calling assembly and mscorlib.
            string panelClass = sourceElement.GetAttribute("class");
            if (!String.IsNullOrEmpty(panelClass))
            {
                return new PanelData()
                {
                    Type = Type.GetType(panelClass, true),
                    Parameters = GetPanelParameters(sourceElement)
                };
            }

            return null;
        }

        private void LoadFormSettings(XmlDocument optionXmlDoc)
        {
            // The title comes from the root element's name attribute. GetAttribute returns an
            // empty string when the attribute is absent, so the designer title stays.
            string title = optionXmlDoc.DocumentElement.GetAttribute("name");
            if (title != null && title.Length > 0)
            {
                this.Text = title;
            }
        }

        private Dictionary<string, string> GetPanelParameters(XmlElement sourceElement)
        {
            Dictionary<string, string> parameters = null;
            // Only direct Para children count. The first occurrence of a name wins and nameless
            // entries are dropped, e.g. a=1 then a=2 gives a=1. A missing value attribute gives an
            // empty string.
            XmlNodeList paraNodes = sourceElement.SelectNodes("./Para");

            parameters = new Dictionary<string, string>(paraNodes.Count);

            foreach (XmlElement paraNode in paraNodes)
            {
                string name = paraNode.GetAttribute("name"),
                    value = paraNode.GetAttribute("value");

                if (name != null && name.Length > 0 && !parameters.ContainsKey(name))
                {
                    parameters.Add(name, value);
                }
            }

            return parameters;
        }

        /// <summary>
        /// Get Expand info from node xml element,
        /// if attribute expand is not existed or value is 
        /// not true, then get expand info from children nodes.
        /// </summary>
        /// <param name="node">Target tree view node.</param>
        /// <param name="nodeElement">XML element from which we get expand info, from xml file or default xml.</param>
        /// <returns>Expand info.</returns>
        private bool ExpandNode(TreeNode node, XmlElement nodeElement)
        {
            // bool.TryParse ignores case and surrounding whitespace, so "True" expands. Unparsable
            // values count as false and fall through to the children check.
            string expandInfo = nodeElement.GetAttribute("expand");
            if (!string.IsNullOrEmpty(expandInfo))
            {
                bool expandNode = false;
                bool.TryParse(expandInfo, out expandNode);

                if (expandNode == true)
                {
                    return true;
                }
            }

            // Relies on children being built and expanded before their parent is checked, as
            // BuildOptionSubtrees and BuildOptionTree do.
            foreach (TreeNode subNode in node.Nodes)
            {
                if (NodeExpanded(subNode))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// use recursion to get whether the node expanded or not.
        /// </summary>
        /// <param name="node">node.</param>
        /// <returns>whether this node is expanded.</returns>
        private bool NodeExpanded(TreeNode node)
        {
            if (node.IsExpanded)
            {
                return true;
            }

            foreach (TreeNode subNode in node.Nodes)
            {
                if (NodeExpanded(subNode))
                {
                    return true;
                }
            }

            return false;
        }
        #endregion

        #region Auto-generated code of Windows Form Class
        #region Disposing Logic ----------------
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        #endregion

        #region Component Designer generated code ---------------
        // Required designer variable.
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ConfigurationFormWithLibraryOption));

            this.SuspendLayout();

            this.tvConfigurationOptions.LineColor = System.Drawing.Color.Black;
            this.tvConfigurationOptions.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.tvConfigurationOptions_AfterSelect);

            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.ClientSize = new System.Drawing.Size(672, 391);
            this.Icon = (global::System.Drawing.Icon)resources.GetObject("$this.Icon");
            this.Name = "ConfigurationFormWithLibraryOption";
            this.Load += new System.EventHandler(this.ConfigurationFormWithLibraryOption_Load);

            this.ResumeLayout(false);

        }
        #endregion Designer generated code
        #endregion
    }
}
