// Stands in for the engine's UI (UnityEngine.UI, UnityEngine.Events) and its text components
// (TMPro): images, buttons whose click runs their listeners, a vertical layout, and labels.
using System;
using System.Collections.Generic;
using UnityEngine.Events;

namespace UnityEngine.Events
{
    /// <summary>
    /// This is a class wrapping an Action, while Unity's UnityAction is a delegate type.
    /// </summary>
    public sealed class UnityAction
    {
        private readonly Action _action;
        private UnityAction(Action action) { _action = action; }
        public void Invoke() => _action();
        public static implicit operator UnityAction(Action action) => new(action);
    }

    public abstract class UnityEventBase
    {
        internal abstract UnityEventBase Copy();
    }

    public class UnityEvent : UnityEventBase
    {
        private List<UnityAction> _listeners = new();

        public void AddListener(UnityAction call) => _listeners.Add(call);

        public void Invoke()
        {
            foreach (var l in _listeners.ToArray()) l.Invoke();
        }

        internal override UnityEventBase Copy()
        {
            var copy = (UnityEvent)MemberwiseClone();
            copy._listeners = new List<UnityAction>(_listeners);
            return copy;
        }
    }
}

namespace UnityEngine.UI
{
    public class Graphic : MonoBehaviour
    {
        public Color color { get; set; } = new(1, 1, 1);
        public bool raycastTarget { get; set; } = true;
    }

    public class Image : Graphic
    {
        public Sprite sprite { get; set; }
    }

    public class Button : MonoBehaviour
    {
        public class ButtonClickedEvent : UnityEvent
        {
        }

        public ButtonClickedEvent onClick { get; set; } = new();
        public Graphic targetGraphic { get; set; }
    }

    public abstract class LayoutGroup : MonoBehaviour
    {
    }

    /// <summary>Stacks its shown children from the top down, each as tall as its own height.</summary>
    public class VerticalLayoutGroup : LayoutGroup
    {
        /// <summary>
        /// Children are laid out on every Update from sizeDelta alone, with no padding, spacing or
        /// preferred sizes, which Unity's group does take into account during its layout rebuilds.
        /// </summary>
        private void Update()
        {
            float y = 0f;
            foreach (var child in transform.children)
            {
                if (child is not RectTransform r || !r.gameObject.activeSelf) continue;
                float h = r.sizeDelta.y;
                r.anchorMin = new Vector2(0f, 1f);
                r.anchorMax = new Vector2(1f, 1f);
                r.offsetMin = new Vector2(0f, -y - h);
                r.offsetMax = new Vector2(0f, -y);
                y += h;
            }
        }
    }
}

namespace TMPro
{
    [Flags]
    public enum FontStyles { Normal = 0, Bold = 1, Italic = 2, Underline = 4, UpperCase = 16 }

    public enum TextOverflowModes { Overflow, Ellipsis, Masking, Truncate }

    public enum TextAlignmentOptions { Left = 257, Center = 514, MidlineLeft = 4097, Midline = 4098, MidlineRight = 4100 }

    public class TMP_FontAsset : UnityEngine.Object
    {
    }

    public class TMP_Text : UnityEngine.UI.Graphic
    {
        public string text { get; set; } = "";
        public TMP_FontAsset font { get; set; }
        public UnityEngine.Material fontSharedMaterial { get; set; }
        public FontStyles fontStyle { get; set; }
        public float fontSize { get; set; } = 36f;
        public bool enableAutoSizing { get; set; }
        public bool enableWordWrapping { get; set; } = true;
        public TextOverflowModes overflowMode { get; set; }
        public bool richText { get; set; } = true;
        public TextAlignmentOptions alignment { get; set; } = TextAlignmentOptions.Left;
    }

    public class TextMeshProUGUI : TMP_Text
    {
    }
}
