using UnityEngine;

namespace Ledger.Cruncher;

/// <summary>One way of drawing the bank app: built once into the app's screen, rendered on every change.</summary>
internal interface IView
{
    void Build(RectTransform root);
    void Render();
}

/// <summary>How the Ledger app looks; see the Look setting in Plugin.cs.</summary>
public enum Look { System, Retro, Modern }
