using System;
using System.Collections.Generic;
using System.Linq;
using Il2CppInterop.Runtime;
using TMPro;
using UnityEngine;
using UnityEngine.UI;
using Object = UnityEngine.Object;

namespace Ledger.Cruncher;

// Everything the bank's apps are drawn from: the palette, the fonts, panels, labels and buttons, and the
// lines a page is made of. Sizes are fractions of the drawing height, so every screen lays out the same.
internal static class Ui
{
    internal static Color Pale;     // headstrip fill, pressed button face
    internal static Color Field;    // button face
    internal static Color Outline;  // every outline, and the chart's base line
    internal static Color Light;    // the lifted (bevel light) edge
    internal static Color Shade;    // the pressed (bevel shade) edge
    internal static Color Ink;      // text
    internal static Color Grey;     // muted text
    internal static Color In;       // money in
    internal static Color Out;      // money out, an overdue
    internal static Color Warn;
    internal static Color Bar;      // the chart's columns
    internal static Color BarToday; // the last column
    internal static Color Zebra;    // alternating entry rows
    internal static Color WindowTop;
    internal static Color WindowBottom;
    internal static Color TitleTop;
    internal static Color TitleMid;
    internal static Color TitleBottom;
    internal static Color TitleText;

    // Fractions of the screen's height, so every screen lays out the same.
    internal const float OutlineW = 0.004f;
    internal const float BevelW = 0.006f;
    internal const float ButtonBevelW = 0.0035f; // the smaller bevel of a button
    internal const float RowH = 0.068f;
    internal const float Text = 0.043f;
    internal const float Caps = 0.045f;
    /// <summary>
    /// A chart of columns takes this many rows of a page.
    /// </summary>
    internal const int ColumnsRows = 4;

    internal sealed class FontSpec
    {
        public TMP_FontAsset Font;
        public Material Material;
        public FontStyles Style;
    }

    internal static readonly FontSpec BodyFont = new();
    internal static readonly FontSpec CapsFont = new();
    internal static readonly FontSpec TitleFont = new();

    internal static AudioEvent ClickSound;
    /// <summary>
    /// The drawing height in units. Size multiplies by it: with 1000, Text becomes 43.
    /// </summary>
    internal static float Height = 1f;

    /// <summary>
    /// A 4x4 ordered-dither matrix. Each of 0..15 appears once.
    /// </summary>
    private static readonly int[] Bayer = { 0, 8, 2, 10, 12, 4, 14, 6, 3, 11, 1, 9, 15, 7, 13, 5 };
    /// <summary>
    /// Blend sprites, keyed by size and colours, so equal panels share one texture.
    /// </summary>
    private static readonly Dictionary<string, Sprite> Shades = new();

    static Ui()
    {
        // The colour fields are set before any Line is built, because Line's defaults read Ink.
        UsePalette(false);
    }

    /// <summary>
    /// Only the outline, fill and text shades differ between the two palettes. The money colours
    /// and the window and title blends are the same in both.
    /// </summary>
    internal static void UsePalette(bool green)
    {
        Field = Hex("FFFFFF");
        Light = Hex("FFFFFF");
        In = Hex("2F6B1E");
        Out = Hex("8A2020");
        Warn = Hex("8A5A00");
        if (green)
        {
            Pale = Hex("C6DDCF");
            Outline = Hex("24453A");
            Shade = Hex("7FA08F");
            Ink = Hex("1E2A25");
            Grey = Hex("66766E");
            Bar = Hex("3E8A6A");
            BarToday = Hex("24453A");
            Zebra = Hex("EDF4EF");
        }
        else
        {
            Pale = Hex("D6CCEA");
            Outline = Hex("2B2245");
            Shade = Hex("9183B8");
            Ink = Hex("1E1A40");
            Grey = Hex("6F6A88");
            Bar = Hex("6A57A8");
            BarToday = Hex("2B2245");
            Zebra = Hex("F1EDF8");
        }

        WindowTop = Hex("E8F1EB");
        WindowBottom = Hex("C9DCD0");
        TitleTop = Hex("6FB494");
        TitleMid = Hex("3E8A6A");
        TitleBottom = Hex("1F5A43");
        TitleText = Hex("F4FBF7");
    }

    internal static Color Hex(string hex)
    {
        // A bad hex string shows as magenta rather than failing.
        return ColorUtility.TryParseHtmlString("#" + hex, out Color c) ? c : Color.magenta;
    }

    /// <summary>
    /// The RGB form drops alpha.
    /// </summary>
    internal static string Tag(Color c) => "#" + ColorUtility.ToHtmlStringRGB(c);

    // The font, material and style a laid-out label carries.
    internal static FontSpec From(TextMeshProUGUI t)
    {
        FontSpec f = new();
        // A missing label gives null font and material and the default style, which Label and Copy
        // then leave unapplied.
        if (t == null)
        {
            return f;
        }

        f.Font = t.font;
        f.Material = t.fontSharedMaterial;
        f.Style = t.fontStyle;
        return f;
    }

    internal static void Copy(FontSpec from, FontSpec to)
    {
        // A null source font or material keeps the target's own, but the style is always
        // overwritten.
        to.Font = from.Font ?? to.Font;
        to.Material = from.Material ?? to.Material;
        to.Style = from.Style;
    }

    internal static float Size(float fraction) => Height * fraction;

    internal static RectTransform Rect(Transform parent, string name, float x0, float y0, float x1, float y1)
    {
        // The new object takes the parent's layer so it is drawn by the same camera.
        var go = new GameObject(name) { layer = parent.gameObject.layer };
        RectTransform r = go.AddComponent<RectTransform>();
        // worldPositionStays is false, so the anchors below are read in the parent's space.
        r.SetParent(parent, false);
        r.anchorMin = new Vector2(x0, y0);
        r.anchorMax = new Vector2(x1, y1);
        r.offsetMin = Vector2.zero;
        r.offsetMax = Vector2.zero;
        r.localScale = Vector3.one;
        r.localRotation = Quaternion.identity;
        return r;
    }

    internal static RectTransform Panel(Transform parent, string name, Color colour, float x0, float y0, float x1, float y1)
    {
        RectTransform r = Rect(parent, name, x0, y0, x1, y1);
        Image img = r.gameObject.AddComponent<Image>();
        img.color = colour;
        // Decorative panels take no clicks, so they never hide a button under them. Clickable
        // turns this back on.
        img.raycastTarget = false;
        return r;
    }

    // An edge is inset from the whole panel by a distance, not by its own thickness.
    private static RectTransform Inset(Transform parent, string name, Color colour,
        float l, float b, float r, float t)
    {
        // The anchors fill the parent, and the offsets then pull each side in by a size-scaled
        // distance.
        RectTransform rect = Panel(parent, name, colour, 0f, 0f, 1f, 1f);
        rect.offsetMin = new Vector2(Size(l), Size(b));
        rect.offsetMax = new Vector2(-Size(r), -Size(t));
        return rect;
    }

    // Raised (or sunken) panel: a dark outline, a light (or shade) edge and its opposite, then the face.
    // `raised` puts the light on the left and top. Returns the face, to put the content on.
    internal static RectTransform Frame(Transform parent, string name, Color fill, bool raised,
        float x0, float y0, float x1, float y1)
    {
        return Framed(parent, name, fill, raised, x0, y0, x1, y1).Item2;
    }

    internal static (RectTransform, RectTransform) Framed(Transform parent, string name, Color fill, bool raised,
        float x0, float y0, float x1, float y1, float bevel = BevelW)
    {
        RectTransform panel = Panel(parent, name, Outline, x0, y0, x1, y1);

        // Later siblings draw over earlier ones. EdgeB and Field cover EdgeA except a bevel-wide
        // strip on the left and top, and Field covers EdgeB except the right and bottom strip.
        Inset(panel, "EdgeA", raised ? Light : Shade, OutlineW, OutlineW, OutlineW, OutlineW);
        Inset(panel, "EdgeB", raised ? Shade : Light, OutlineW + bevel, OutlineW, OutlineW, OutlineW + bevel);
        RectTransform field = Inset(panel, "Field", fill, OutlineW + bevel, OutlineW + bevel, OutlineW + bevel, OutlineW + bevel);
        return (panel, field);
    }

    // A vertical blend across a panel, made of flat-colour bands and dither between them. `grain` is how
    // tall one band is, as a fraction of the screen.
    internal static RectTransform Dither(Transform parent, string name,
        float x0, float y0, float x1, float y1, Color top, Color mid, Color bottom, float grain = 0.0035f)
    {
        // rect.rect is read at once, so the parent must already have its size for the band count
        // to be right.
        RectTransform rect = Rect(parent, name, x0, y0, x1, y1);
        Image img = rect.gameObject.AddComponent<Image>();
        // Clamped so the texture holds a whole dither tile and stays small.
        int w = Math.Clamp((int)(rect.rect.width / Size(grain)), 8, 1024);
        // As an example, a rect 400 tall with Height 1000 and grain 0.0035 gives h = 114 bands.
        int h = Math.Clamp((int)(rect.rect.height / Size(grain)), 4, 1024);
        img.sprite = Shaded(w, h, top, mid, bottom);
        img.raycastTarget = false;
        return rect;
    }

    // Top to mid over the upper half and mid to bottom over the lower, a 4x4 Bayer threshold deciding each
    // pixel. Rows are authored top down and a sprite's rows run the other way.
    private static Sprite Shaded(int w, int h, Color top, Color mid, Color bottom)
    {
        // Tag ignores alpha, so colours that differ only in alpha share a sprite.
        string key = $"{w}x{h}:{Tag(top)}{Tag(mid)}{Tag(bottom)}";
        // A destroyed sprite compares equal to null in Unity, and is then built again.
        if (Shades.TryGetValue(key, out Sprite s) && s != null)
        {
            return s;
        }

        var tex = new Texture2D(w, h, TextureFormat.RGBA32, false)
        {
            filterMode = FilterMode.Point,
            wrapMode = TextureWrapMode.Clamp,
            name = "Ledger_shade",
            hideFlags = HideFlags.HideAndDontSave
        };
        var pixels = new Color[w * h];
        for (int row = 0; row < h; row++)
        {
            // SetPixels fills from the bottom row up, so row 0 gets u near 1, the bottom colour.
            // With h = 4, row 0 gives u = 0.875.
            float u = 1f - (row + 0.5f) / h; // 0 at the top of the picture, 1 at its bottom
            Color a, b;
            float t;
            // Each half blends over t from 0 to 1.
            if (u >= 0.5f) { a = mid; b = bottom; t = (u - 0.5f) * 2f; }
            else { a = top; b = mid; t = u * 2f; }

            for (int x = 0; x < w; x++)
            {
                // Thresholds spread evenly over (0, 1).
                float pick = Bayer[(row % 4) * 4 + (x % 4)];
                // The thresholds run from 0.03125 to 0.96875. At t = 0.5 exactly 8 of the 16 cells
                // take b.
                float threshold = (pick + 0.5f) / 16f;
                pixels[row * w + x] = t > threshold ? b : a;
            }
        }

        tex.SetPixels(pixels);
        tex.Apply();
        s = Sprite.Create(tex, new Rect(0, 0, w, h), new Vector2(0.5f, 0.5f), 100f);
        s.name = "Ledger_shade";
        s.hideFlags = HideFlags.HideAndDontSave;
        Shades[key] = s;
        return s;
    }

    internal static TextMeshProUGUI Label(Transform parent, string text, float size, Color colour,
        float x0, float y0, float x1, float y1,
        TextAlignmentOptions align = TextAlignmentOptions.MidlineLeft, FontSpec font = null)
    {
        // Null font fields below leave TextMeshPro's own default in place.
        font ??= BodyFont;
        RectTransform rect = Rect(parent, "Text", x0, y0, x1, y1);
        TextMeshProUGUI t = rect.gameObject.AddComponent<TextMeshProUGUI>();

        if (font.Font != null)
        {
            t.font = font.Font;
        }

        if (font.Material != null)
        {
            t.fontSharedMaterial = font.Material;
        }

        t.fontStyle = font.Style;
        t.raycastTarget = false;
        // Text stays on one line at a fixed size, and anything longer is cut with an ellipsis.
        t.enableAutoSizing = false;
        t.enableWordWrapping = false;
        t.overflowMode = TextOverflowModes.Ellipsis;
        t.richText = true;
        t.fontSize = Size(size);
        t.color = colour;
        t.alignment = align;
        t.text = text;
        return t;
    }

    // A panel that acts as a button.
    internal static void Clickable(RectTransform rect, Action onClick)
    {
        Image img = rect.GetComponent<Image>();
        if (img != null)
        {
            // Children drawn by Label and Panel take no raycasts, so clicks on them reach this
            // image.
            img.raycastTarget = true;
        }

        var button = rect.gameObject.AddComponent<Button>();
        button.targetGraphic = img;
        button.onClick.AddListener((UnityEngine.Events.UnityAction)onClick);

        // Clicks the way the game's own computer controls do.
        var osui = rect.gameObject.AddComponent<ComputerOSUIComponent>();
        osui.button = button;
        // With no loaded sound, the component keeps whatever sfx it has.
        if (ClickSound != null)
        {
            osui.sfx = ClickSound;
        }
    }

    internal static RectTransform ButtonAt(Transform parent, string text, Action onClick,
        float x0, float y0, float x1, float y1, bool pressed = false, float size = Text)
    {
        // A pressed button is sunken with the pale face. The clickable part is the outer outline
        // panel, not the face.
        var (panel, field) = Framed(parent, "Button", pressed ? Pale : Field, !pressed, x0, y0, x1, y1,
            bevel: ButtonBevelW);
        Clickable(panel, onClick);
        Label(field, text, size, Ink, 0f, 0f, 1f, 1f, TextAlignmentOptions.Center);
        return panel;
    }

    internal static void Clear(Transform parent)
    {
        // Hidden at once, since Destroy only takes effect at the end of the frame.
        for (int i = parent.childCount - 1; i >= 0; i--)
        {
            GameObject child = parent.GetChild(i).gameObject;
            child.SetActive(false);
            Object.Destroy(child);
        }
    }

    // Lines split into pages of at most `rows` rows. A strip stays with the line after it, and a line that
    // keeps with the previous one stays with that; such a group moves to the next page whole when it fits
    // on one. A page never starts with a gap.
    internal static List<List<Line>> Pages(List<Line> lines, int rows)
    {
        List<List<Line>> groups = new();
        for (int i = 0; i < lines.Count; i++)
        {
            // Consecutive strips and keep-with lines chain into one group: strip, strip, text make
            // a single group.
            bool joined = i > 0 && (lines[i - 1].Kind == Kind.Strip || lines[i].KeepWithPrevious);
            if (!joined || groups.Count == 0)
            {
                groups.Add(new List<Line>());
            }

            groups[groups.Count - 1].Add(lines[i]);
        }

        // There is always at least one page, even for no lines.
        List<List<Line>> pages = new() { new List<Line>() };
        int used = 0;

        void Put(Line line)
        {
            // A dropped gap takes no rows.
            if (used == 0 && line.Kind == Kind.Gap)
            {
                return;
            }

            pages[pages.Count - 1].Add(line);
            used += line.Rows;
        }

        void Break()
        {
            pages.Add(new List<Line>());
            used = 0;
        }

        foreach (List<Line> group in groups)
        {
            int size = group.Sum(l => l.Rows);
            if (size <= rows)
            {
                // For example, with rows = 8, used = 6 and a group of 3, the group starts a new
                // page. used > 0 keeps pages from being empty.
                if (used + size > rows && used > 0)
                {
                    Break();
                }

                foreach (Line line in group)
                {
                    Put(line);
                }

                continue;
            }

            // A group taller than a page is split line by line.
            foreach (Line line in group)
            {
                if (used + line.Rows > rows && used > 0)
                {
                    Break();
                }

                Put(line);
            }
        }

        return pages;
    }

    // One page of lines, top down, each row RowH of the screen tall.
    internal static void Draw(RectTransform area, List<Line> page)
    {
        // The floor keeps an unsized area from dividing by zero.
        float areaHeight = Math.Max(0.0001f, area.rect.height);
        // This is one row as a fraction of the area. With Height 1000 the row is 68 tall, so an
        // area of 680 gives 0.1, ten rows.
        float row = Size(RowH) / areaHeight;
        int at = 0;
        int entries = 0;
        foreach (Line line in page)
        {
            float top = 1f - at * row;
            // Lines past the bottom are squashed at 0 rather than left out.
            float bottom = Math.Max(0f, top - line.Rows * row);
            at += line.Rows;
            switch (line.Kind)
            {
                case Kind.Strip:
                    // A tenth less than a row, spread as 8% top and bottom, leaves a gap between
                    // strips.
                    RectTransform strip = Panel(area, "Strip", Pale, 0f, bottom + row * 0.08f, 1f, top - row * 0.08f);
                    Label(strip, line.Left, Caps, Ink, 0.02f, 0f, 0.98f, 1f, TextAlignmentOptions.MidlineLeft, CapsFont);
                    // Row striping restarts under each strip.
                    entries = 0;
                    break;
                case Kind.Text:
                    float right = 1f;
                    if (line.Buttons != null && line.Buttons.Count > 0)
                    {
                        const float buttonW = 0.17f;
                        const float buttonGap = 0.01f;
                        float edge = 1f;
                        // Buttons are placed right to left, 0.17 wide with 0.01 gaps. Two buttons
                        // leave edge at 0.64, so the text ends at 0.63.
                        for (int i = line.Buttons.Count - 1; i >= 0; i--)
                        {
                            (string caption, Action onClick) = line.Buttons[i];
                            // Buttons hang off the area rather than the row, so Clear on the area
                            // removes them too.
                            ButtonAt(area, caption, onClick, edge - buttonW, bottom + row * 0.06f, edge, top - row * 0.06f, false, 0.0387f);
                            edge -= buttonW + buttonGap;
                        }

                        right = edge - buttonGap;
                    }

                    // The two labels overlap between half and 0.62 of the text width. Each is
                    // ellipsised in its own rect.
                    Label(area, line.Left, Text, line.LeftColour, 0.02f, bottom, right * 0.62f, top);
                    Label(area, line.Right, Text, line.RightColour, right * 0.5f, bottom, right - 0.01f, top, TextAlignmentOptions.MidlineRight);
                    break;
                case Kind.Entry:
                    // The second, fourth and later even-numbered entries get the zebra fill.
                    RectTransform cells = entries++ % 2 == 1
                        ? Panel(area, "Zebra", Zebra, 0f, bottom, 1f, top)
                        : Rect(area, "Row", 0f, bottom, 1f, top);
                    Label(cells, line.Left, Text, line.LeftColour, 0.02f, 0f, 0.6f, 1f);
                    Label(cells, line.Mid, Text, line.MidColour, 0.58f, 0f, 0.79f, 1f, TextAlignmentOptions.MidlineRight);
                    Label(cells, line.Right, Text, Grey, 0.79f, 0f, 0.98f, 1f, TextAlignmentOptions.MidlineRight);
                    break;
                case Kind.Bar:
                    Label(area, line.Left, Text, Ink, 0.02f, bottom, 0.36f, top);
                    // The track runs from 0.37 to 0.79. The 0.02 floor keeps the smallest bar
                    // visible.
                    float length = Mathf.Clamp(line.Value, 0.02f, 1f) * 0.42f;
                    float margin = (top - bottom) * 0.28f;
                    Panel(area, "Bar", line.MidColour, 0.37f, bottom + margin, 0.37f + length, top - margin);
                    Label(area, line.Right, Text, Ink, 0.8f, bottom, 0.98f, top, TextAlignmentOptions.MidlineRight);
                    break;
                case Kind.Columns:
                    if (line.Values != null)
                    {
                        int count = line.Values.Count;
                        // With 14 columns each slot is about 0.069 wide, and 15% padding on each
                        // side leaves the column 70% of its slot.
                        float slot = 0.96f / Math.Max(1, count);
                        Panel(area, "Base", Outline, 0.02f, bottom, 0.98f, bottom + row * 0.04f);
                        for (int c = 0; c < count; c++)
                        {
                            float fraction = Mathf.Clamp01(line.Values[c]);
                            // Zero or negative values draw nothing, so a missing day shows as a
                            // gap over the base line.
                            if (fraction <= 0f)
                            {
                                continue;
                            }

                            // Any positive value is at least 4% tall, so it stays visible.
                            float columnTop = bottom + (top - bottom) * Math.Max(0.04f, fraction);
                            Panel(area, "Column", c == count - 1 ? BarToday : Bar,
                                0.02f + c * slot + slot * 0.15f, bottom, 0.02f + (c + 1) * slot - slot * 0.15f, columnTop);
                        }
                    }

                    break;
            }
        }
    }

    // A line is what one row of the panel holds; a chart of columns takes several rows.
    internal sealed class Line
    {
        public Kind Kind;
        public string Left = "";
        public string Mid = "";
        public string Right = "";
        /// <summary>
        /// The colours are read from the palette when the line is made, so a later UsePalette does
        /// not recolour existing lines.
        /// </summary>
        public Color LeftColour = Ink;
        public Color MidColour = Ink;
        public Color RightColour = Ink;
        public float Value; // a bar: how much fills the track, 0 to 1
        public List<float> Values; // columns: one fraction of full height per bar, 0 to 1
        public List<(string, Action)> Buttons; // a text row's own buttons, laid out from the right
        public bool KeepWithPrevious; // kept on the same page as the line before

        /// <summary>
        /// Only a chart spans several rows. A gap has no drawing case and only takes up its row.
        /// </summary>
        public int Rows => Kind == Kind.Columns ? ColumnsRows : 1;

        public static Line Strip(string text) => new() { Kind = Kind.Strip, Left = text };

        public static Line Gap() => new() { Kind = Kind.Gap };

        public static Line Text(string left, string right = "", Color? leftColour = null, Color? rightColour = null)
        {
            return new Line
            {
                Kind = Kind.Text,
                Left = left,
                Right = right,
                LeftColour = leftColour ?? Ink,
                RightColour = rightColour ?? Ink
            };
        }
    }

    internal enum Kind
    {
        Strip,
        Text,
        Entry,
        Bar,
        Columns,
        Gap
    }
}
