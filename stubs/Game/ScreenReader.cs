// Stands in for the engine's renderer and pointer input: instead of drawing, it reads out the
// shown labels top to bottom, and a click goes to the button a label sits on.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using TMPro;
using UnityEngine.UI;

namespace UnityEngine
{
    public static class ScreenReader
    {
        private static readonly Regex Tags = new("<[^>]*>");

        /// <summary>The shown labels under root, one line per row, clickable ones in brackets.</summary>
        public static List<string> Read(Transform root)
        {
            var labels = Shown(root)
                .Select(t => (Text: Plain(t), Box: Box(t), Click: ButtonOf(t) != null))
                .Where(l => l.Text.Length > 0)
                .OrderByDescending(l => l.Box.y + l.Box.height / 2).ToList();

            var rows = new List<List<(string Text, Rect Box, bool Click)>>();
            foreach (var l in labels)
            {
                var row = rows.LastOrDefault();
                var first = row?[0].Box ?? default;
                if (row != null && Math.Abs(first.y + first.height / 2 - (l.Box.y + l.Box.height / 2)) < 0.4f * Math.Min(first.height, l.Box.height))
                    row.Add(l);
                else rows.Add(new() { l });
            }
            return rows.Select(r => string.Join("  ", r.OrderBy(l => l.Box.x).Select(l => l.Click ? $"[{l.Text}]" : l.Text))).ToList();
        }

        /// <summary>Clicks the button under the first shown label that reads text; false when there is none.</summary>
        public static bool Click(Transform root, string text)
        {
            var button = Shown(root).Where(t => Plain(t) == text).Select(ButtonOf).FirstOrDefault(b => b != null);
            if (button == null) return false;
            button.onClick.Invoke();
            return true;
        }

        private static IEnumerable<TextMeshProUGUI> Shown(Transform root)
            => root.GetComponentsInChildren<TextMeshProUGUI>().Where(t => Box(t).height > 0);

        private static string Plain(TMP_Text t) => Tags.Replace(t.text ?? "", "").Replace('\n', ' ').Trim();

        private static Rect Box(Component c)
        {
            if (c.transform is not RectTransform r) return default;
            var o = r.Origin;
            var rect = r.rect;
            return new Rect(o.x + rect.x, o.y + rect.y, rect.width, rect.height);
        }

        private static Button ButtonOf(Component c)
        {
            for (var t = c.transform; t != null; t = t.parent)
                if (t.GetComponent<Button>() is { } b) return b;
            return null;
        }
    }
}
