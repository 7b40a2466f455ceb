/*
 * Extension helpers on WPF visuals. One converts device pixels to device-independent units, and
 * two walk the visual tree to find the nearest ancestor or the first descendant of a given type.
 * None of them keep state.
 */
using System.Windows;
using System.Windows.Media;

namespace Multimeter
{
    public static class VisualService
    {
        public static double GetDpiFactor(this Visual target)
        {
            var presentationSource = PresentationSource.FromVisual(target);

            // M11 is the horizontal device scale, so at 150% scaling it is 1.5 and the result is
            // about 0.667. A visual that is not connected to a presentation source gets 1.
            if (presentationSource != null)
                return 1.0 / presentationSource.CompositionTarget.TransformToDevice.M11;
            return 1;
        }

        /// <summary>
        /// Returns the nearest ancestor of type T, walking up one parent at a time, or null once
        /// the root is passed.
        /// </summary>
        public static T GetAncestor<T>(this DependencyObject target) where T : DependencyObject
        {
            var p = VisualTreeHelper.GetParent(target);
            if (p is T)
                return (T) p;

            if (p != null)
                return GetAncestor<T>(p);

            return null;
        }

        /// <summary>
        /// Depth-first search: each child is tested before its own descendants, so a match deep in
        /// the first child's subtree wins over a later sibling.
        /// </summary>
        public static T GetDesendentChild<T>(this DependencyObject target) where T : DependencyObject
        {
            var n = VisualTreeHelper.GetChildrenCount(target);
            if (n == 0)
                return null;

            for (var i = 0; i < n; i++)
            {
                var d = VisualTreeHelper.GetChild(target, i);
                if (d is T)
                    return (T) d;

                var a = GetDesendentChild<T>(d);
                if (a != null)
                    return a;
            }

            return null;
        }
    }
}
