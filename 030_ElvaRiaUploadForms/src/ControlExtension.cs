/*
 * Extension helpers for WinForms. GetChildForm reuses an owned form of type T, or creates and
 * attaches a new one when none exists or the match is disposed; ShowAndSelect scrolls a tree node
 * into view and selects it if it sits in a tree.
 */
using System.Windows.Forms;

namespace ElvaRia.Upload.Forms
{
    public static class FormExtension
    {
        public static T GetChildForm<T>(this Form parent) where T : Form, new()
        {
            T result = null;

            foreach (Form child in parent.OwnedForms)
            {
                if (child is T)
                {
                    // A disposed match is detached and the loop stops with result still null, so a
                    // fresh T is created and owned below.
                    if (child.IsDisposed)
                    {
                        parent.RemoveOwnedForm(child);
                        break;
                    }

                    result = (T)child;
                    break;
                }
            }

            if (result == null)
            {
                result = new T();

                parent.AddOwnedForm(result);

            }
            return result;
        }
    }

    public static class TreeNodeExtension
    {
        public static void ShowAndSelect(this TreeNode node)
        {
            node.EnsureVisible();

            if (node.TreeView != null)
                node.TreeView.SelectedNode = node;
        }
    }
}
