// Stand-in for TreeViewMS.dll, the multi-select TreeView control (not served on NuGet) that 048
// (Access Manager) and 069 (Podcast Manager) use. A click selects one node; Ctrl+click adds or
// removes a node; Shift+click selects the run of visible nodes from the last clicked one.
// SelectedNodes holds the selected TreeNodes; setting it to Nothing/null (as the designers do
// when their .resx holds no list) gives an empty list.
using System.Collections;
using System.Drawing;
using System.Windows.Forms;

namespace TreeViewMS
{
    public class TreeViewMS : TreeView
    {
        private ArrayList selectedNodes = new ArrayList();
        private TreeNode lastNode;

        public ArrayList SelectedNodes
        {
            get { return selectedNodes; }
            set
            {
                RemovePaint();
                selectedNodes = value ?? new ArrayList();
                PaintSelected();
            }
        }

        protected override void OnBeforeSelect(TreeViewCancelEventArgs e)
        {
            base.OnBeforeSelect(e);
            // The multi-selection is drawn by this control, so a Ctrl click on a selected node
            // (which removes it) must not make it the TreeView's selected node again.
            if ((ModifierKeys & Keys.Control) != 0 && e.Node != null && selectedNodes.Contains(e.Node))
                SelectedNode = null;
        }

        protected override void OnAfterSelect(TreeViewEventArgs e)
        {
            TreeNode node = e.Node;
            if (node != null)
            {
                if ((ModifierKeys & Keys.Control) != 0)
                {
                    if (selectedNodes.Contains(node)) { Unpaint(node); selectedNodes.Remove(node); }
                    else selectedNodes.Add(node);
                }
                else if ((ModifierKeys & Keys.Shift) != 0 && lastNode != null && lastNode.TreeView == this)
                {
                    RemovePaint();
                    selectedNodes.Clear();
                    bool down = lastNode.Bounds.Y <= node.Bounds.Y;
                    for (TreeNode n = lastNode; n != null; n = down ? n.NextVisibleNode : n.PrevVisibleNode)
                    {
                        selectedNodes.Add(n);
                        if (n == node) break;
                    }
                }
                else
                {
                    RemovePaint();
                    selectedNodes.Clear();
                    selectedNodes.Add(node);
                }
                if ((ModifierKeys & Keys.Shift) == 0) lastNode = node;
                PaintSelected();
            }
            base.OnAfterSelect(e);
        }

        private void PaintSelected()
        {
            foreach (TreeNode n in selectedNodes)
            {
                n.BackColor = SystemColors.Highlight;
                n.ForeColor = SystemColors.HighlightText;
            }
        }

        private void RemovePaint()
        {
            foreach (TreeNode n in selectedNodes) Unpaint(n);
        }

        private void Unpaint(TreeNode n)
        {
            n.BackColor = BackColor;
            n.ForeColor = ForeColor;
        }
    }
}
