// Stand-in for Telerik.Windows.Controls (Telerik UI for WPF): the visual tree extension methods ParentOfType and ChildrenOfType.
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;

namespace Telerik.Windows.Controls
{
    public static class ParentOfTypeExtensions
    {
        /// <summary>The nearest ancestor of type T in the visual (or else logical) tree, or null.</summary>
        public static T ParentOfType<T>(this DependencyObject element) where T : DependencyObject
        {
            if (element == null) return null;
            DependencyObject parent = GetParent(element);
            while (parent != null)
            {
                T typed = parent as T;
                if (typed != null) return typed;
                parent = GetParent(parent);
            }
            return null;
        }

        internal static DependencyObject GetParent(DependencyObject element)
        {
            DependencyObject parent = null;
            if (element is Visual || element is System.Windows.Media.Media3D.Visual3D)
            {
                parent = VisualTreeHelper.GetParent(element);
            }
            if (parent == null)
            {
                FrameworkContentElement content = element as FrameworkContentElement;
                if (content != null) return content.Parent;
                FrameworkElement framework = element as FrameworkElement;
                if (framework != null) return framework.Parent ?? framework.TemplatedParent;
            }
            return parent;
        }
    }

    public static class ChildrenOfTypeExtensions
    {
        /// <summary>All descendants of type T in the visual tree, depth first.</summary>
        public static IEnumerable<T> ChildrenOfType<T>(this DependencyObject element) where T : DependencyObject
        {
            var found = new List<T>();
            Collect(element, found);
            return found;
        }

        private static void Collect<T>(DependencyObject element, List<T> found) where T : DependencyObject
        {
            if (element == null || !(element is Visual || element is System.Windows.Media.Media3D.Visual3D)) return;
            FrameworkElement framework = element as FrameworkElement;
            if (framework != null) framework.ApplyTemplate();
            int count = VisualTreeHelper.GetChildrenCount(element);
            for (int i = 0; i < count; i++)
            {
                DependencyObject child = VisualTreeHelper.GetChild(element, i);
                T typed = child as T;
                if (typed != null) found.Add(typed);
                Collect(child, found);
            }
        }
    }
}
