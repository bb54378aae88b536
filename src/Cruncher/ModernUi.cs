#nullable enable
using System;
using TMPro;
using UnityEngine;
using UI = UnityEngine.UI;

namespace Ledger.Cruncher;

/// <summary>
/// The Ledger chrome built on top of the standard theme: the soft white card, the
/// dark-green top bar, deep-teal accent.
/// </summary>
internal static class ModernUi
{
    /// <summary>The border width, uniform everywhere.</summary>
    internal const float Edge = 0.008f;

    /// <summary>
    /// A panel with a soft border — an outer frame, then its inner surface inset. The
    /// panel keeps its own name and anchors.
    /// </summary>
    private static RectTransform Inset(RectTransform frame, Color colour)
    {
        // The inner panel fills the frame's full anchors, then shrinks by the edge on each side.
        // This leaves a frame-coloured border of that width showing around it.
        RectTransform inner = Ui.Panel(frame, "Inner", colour, 0f, 0f, 1f, 1f);
        float e = Ui.Size(Edge);
        inner.offsetMin = new Vector2(e, e);
        inner.offsetMax = new Vector2(-e, -e);
        return inner;
    }

    /// <summary>A feature card with its soft border.</summary>
    internal static RectTransform CardPanel(Transform parent, string name,
        float x0, float y0, float x1, float y1)
    {
        // This returns the inner surface, not the frame, so callers add content to the white card.
        return Inset(Ui.Panel(parent, name, CardLine, x0, y0, x1, y1), Card);
    }

    /// <summary>A label in the theme's title font.</summary>
    internal static TextMeshProUGUI Label(Transform parent, string text, float size,
        Color colour, float x0, float y0, float x1, float y1,
        TextAlignmentOptions align = TextAlignmentOptions.MidlineLeft, bool bold = false)
    {
        TextMeshProUGUI label = Ui.Rect(parent, "Text", x0, y0, x1, y1).gameObject.AddComponent<TextMeshProUGUI>();

        Ui.FontSpec f = Ui.TitleFont;
        // If no title font or material is available, the TextMeshPro defaults stay.
        if (f.Font != null) label.font = f.Font;
        if (f.Material != null) label.fontSharedMaterial = f.Material;

        // Labels sit over clickable panels, so they must not catch the raycast that should reach
        // the button.
        label.raycastTarget = false;
        label.enableAutoSizing = false;
        label.enableWordWrapping = false;
        label.overflowMode = TextOverflowModes.Ellipsis;
        label.richText = true;
        label.fontSize = Ui.Size(size);
        label.color = colour;
        label.alignment = align;
        label.fontStyle = bold ? FontStyles.Bold : FontStyles.Normal;
        label.text = text;

        return label;
    }

    /// <summary>A button, laid out by anchors like the rest of the theme.</summary>
    internal static RectTransform ButtonAt(Transform parent, string text, Action onClick,
        float x0, float y0, float x1, float y1, bool filled = true, float size = 0.042f)
    {
        RectTransform b = Ui.Panel(parent, "Button", Button, x0, y0, x1, y1);
        // An outlined button is a Button-coloured frame with a white card inset over it, so only
        // the edge keeps the Button colour. The label then switches to Button so it still reads on
        // white.
        if (!filled) Inset(b, Card);

        Ui.Clickable(b, onClick);
        Label(b, text, size, filled ? ButtonText : Button, 0f, 0f, 1f, 1f, TextAlignmentOptions.Center);
        return b;
    }

    /// <summary>
    /// The bands of a card laid out as evenly spread rows, so rhythm holds as the count
    /// changes. Returns the band's lower and upper edges as fractions.
    /// </summary>
    internal static (float, float) RowY(int i, int n, float top = 1f, float bottom = 0f)
    {
        // n must be above zero; at zero the float division yields infinity and the edges come out
        // non-finite instead of throwing. Band 0 is the top one: i=1, n=4 over 1..0 gives span
        // 0.25 and returns (0.5, 0.75).
        float span = (top - bottom) / n;
        return (top - (i + 1) * span, top - i * span);
    }

    /// <summary>A small coloured chip.</summary>
    internal static void Pill(Transform parent, string text, Color bg, Color fg,
        float x0, float y0, float x1, float y1)
    {
        RectTransform pill = Ui.Panel(parent, "Pill", bg, x0, y0, x1, y1);
        Label(pill, text, 0.036f, fg, 0f, 0f, 1f, 1f, TextAlignmentOptions.Center);
    }

    // ---- Colours ----------------------------------------------------------------------

    internal static readonly Color Screen = Ui.Hex("F1EFE8");
    internal static readonly Color TopBar = Ui.Hex("085041");
    internal static readonly Color TopText = Ui.Hex("E1F5EE");
    internal static readonly Color Nav = Ui.Hex("D3D1C7");
    internal static readonly Color NavText = Ui.Hex("444441");
    internal static readonly Color NavOnText = Ui.Hex("04342C");
    internal static readonly Color Accent = Ui.Hex("1D9E75");
    internal static readonly Color Card = Ui.Hex("FFFFFF");
    internal static readonly Color CardLine = Ui.Hex("5F5E5A");
    internal static readonly Color Ink = Ui.Hex("2C2C2A");
    internal static readonly Color Muted = Ui.Hex("5F5E5A");
    internal static readonly Color Button = Ui.Hex("0F6E56");
    internal static readonly Color ButtonText = Ui.Hex("E1F5EE");
    internal static readonly Color In = Ui.Hex("27500A");
    internal static readonly Color Out = Ui.Hex("791F1F");
    internal static readonly Color WarnBg = Ui.Hex("FAEEDA");
    internal static readonly Color WarnText = Ui.Hex("633806");
    internal static readonly Color DangerBg = Ui.Hex("FCEBEB");
    internal static readonly Color DangerText = Ui.Hex("791F1F");
    internal static readonly Color Spend = Ui.Hex("D85A30");
    internal static readonly Color Zebra = Ui.Hex("EEECE4");
}
