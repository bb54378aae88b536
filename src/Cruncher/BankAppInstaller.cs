using System;
using System.IO;
using System.Linq;
using HarmonyLib;
using SOD.Common.Lib;
using UnityEngine;
using UnityEngine.UI;

namespace Ledger.Cruncher
{
    /// <summary>
    /// Finds VMail, clones it with a screen of its own and adds the copy to the app
    /// lists of the Cruncher computers. Runs once, when the main menu starts.
    /// </summary>
    [HarmonyPatch(typeof(MainMenuController), "Start")]
    public static class BankAppInstaller
    {
        /// <summary>
        /// Used for the preset's name, the screen's name, the string key, and to find the icon on a
        /// desktop.
        /// </summary>
        public const string AppName = "Ledger";
        public const string Label = "Ledger";

        internal static CruncherAppPreset Preset { get; private set; }

        private static bool _done;

        [HarmonyPrefix]
        public static void Prefix()
        {
            // The flag is set before installing, so later starts of the main menu never install a
            // second copy, even if the first attempt failed.
            if (_done) return;
            _done = true;
            try { Install(); }
            catch (Exception e) { Plugin.Log.LogError($"[cruncher] could not install the bank app: {e}"); }
        }

        private static void Install()
        {
            // ----- the clone source -----
            CruncherAppPreset from = Resources.FindObjectsOfTypeAll<CruncherAppPreset>()
                .FirstOrDefault(a => a.name == "VMail");
            GameObject screen = from != null && from.appContent != null && from.appContent.Count > 0
                ? from.appContent[0] : null;
            if (from == null || screen == null)
            {
                Plugin.Log.LogWarning("[cruncher] VMail app not found, no bank app");
                return;
            }

            // ----- the screen: a copy of the other app's, parked under a hidden parent -----
            GameObject holder = new GameObject("LedgerTemplates");
            // The clone is parked under an inactive parent, so its components do not run. The
            // parent also outlives scene loads.
            holder.SetActive(false);
            UnityEngine.Object.DontDestroyOnLoad(holder);
            holder.hideFlags = HideFlags.HideAndDontSave;

            GameObject content = UnityEngine.Object.Instantiate(screen, holder.transform);
            content.name = AppName + "App";
            Rework(content);
            content.AddComponent<BankApp>();

            // ----- the preset: the same screen, the same icon, another name -----
            CruncherAppPreset preset = UnityEngine.Object.Instantiate(from);
            preset.name = AppName;
            // This keeps the preset from being unloaded as an unused asset.
            preset.hideFlags = HideFlags.DontUnloadUnusedAsset;
            // The new list holds only the new screen.
            preset.appContent = new Il2CppSystem.Collections.Generic.List<GameObject>();
            preset.appContent.Add(content);
            // The copy keeps none of VMail's address restrictions.
            preset.onlyInAddresses = new Il2CppSystem.Collections.Generic.List<AddressPreset>();
            Sprite icon = Icon();
            if (icon != null) preset.desktopIcon = icon;
            else Plugin.Log.LogWarning("[cruncher] no bank app icon, keeping the mail one");
            Preset = preset;

            // ----- added to the computers -----
            // In the login app's place if there is one, else right after VMail,
            // else at the end of the list.
            int added = 0;
            foreach (InteractablePreset p in Resources.FindObjectsOfTypeAll<InteractablePreset>())
            {
                var apps = p.additionalApps;
                if (apps == null || apps.Count == 0 || !p.name.Contains("Cruncher")) continue;

                if (Plugin.Cfg.DebugLogging.Value)
                    Plugin.Log.LogInfo($"[cruncher] {p.name} apps: " +
                        string.Join(", ", Enumerable.Range(0, apps.Count)
                            .Select(i => apps[i] != null ? apps[i].name : "?")));

                // The default is -1 because 0 is a valid index and could not mean "not found".
                int login = Enumerable.Range(0, apps.Count)
                    .FirstOrDefault(i => apps[i] != null && apps[i].name == "Login", -1);
                int mail = Enumerable.Range(0, apps.Count)
                    .FirstOrDefault(i => apps[i] != null && apps[i].name == "VMail", -1);
                // Insert pushes the app at that index down one place. [Login, VMail] becomes
                // [Ledger, Login, VMail], and [A, VMail, B] with no Login becomes [A, VMail,
                // Ledger, B].
                int at = login >= 0 ? login : mail >= 0 ? mail + 1 : apps.Count;
                apps.Insert(at, preset);
                added++;
            }

            // ----- the name at the top of the app -----
            SetLabel();

            Plugin.Log.LogInfo($"[cruncher] bank app installed on {added} computer presets");
        }

        /// <summary>
        /// The app's name in the game's "computer" strings, under its lowercased name.
        /// </summary>
        internal static void SetLabel()
        {
            DdsStrings.AddOrUpdate("computer", AppName.ToLowerInvariant(), Label);
        }

        /// <summary>
        /// The screen comes from the mail app, so anything about mail in it is taken
        /// out: the cloned behaviour, the live-text bindings and the buttons' handlers.
        /// </summary>
        private static void Rework(GameObject content)
        {
            var vmail = content.GetComponent<VMailApp>();
            // The component is destroyed at once rather than at the end of the frame, so it is
            // gone before BankApp is added.
            if (vmail != null) UnityEngine.Object.DestroyImmediate(vmail);

            foreach (var auto in content.GetComponentsInChildren<ComputerAutoTextController>(true))
                UnityEngine.Object.DestroyImmediate(auto);

            // Every button but the scroll ones loses its mail handlers.
            foreach (var b in content.GetComponentsInChildren<Button>(true))
                if (!b.name.StartsWith("Scroll")) b.onClick = new Button.ButtonClickedEvent();
        }

        private static Sprite Icon()
        {
            using (var s = typeof(BankAppInstaller).Assembly
                   .GetManifestResourceStream("Ledger.Icons.ledger.png"))
            {
                if (s == null) return null;
                using (var ms = new MemoryStream())
                {
                    s.CopyTo(ms);
                    // The 2×2 size is a placeholder. LoadImage resizes the texture to the image.
                    var tex = new Texture2D(2, 2, TextureFormat.RGBA32, false);
                    // The byte[] converts implicitly to an Il2CppStructArray<byte>.
                    if (!ImageConversion.LoadImage(tex, ms.ToArray(), false))
                    {
                        // The texture of a failed decode is destroyed, so it does not linger.
                        UnityEngine.Object.Destroy(tex);
                        return null;
                    }
                    // Point filtering keeps the icon's pixels sharp when it is scaled.
                    tex.filterMode = FilterMode.Point;
                    tex.wrapMode = TextureWrapMode.Clamp;
                    tex.name = "Ledger_icon";
                    tex.hideFlags = HideFlags.HideAndDontSave;
                    Sprite sp = Sprite.Create(tex, new Rect(0, 0, tex.width, tex.height),
                                              new Vector2(0.5f, 0.5f), 100f);
                    sp.name = "Ledger_icon";
                    sp.hideFlags = HideFlags.HideAndDontSave;
                    return sp;
                }
            }
        }

        // ----- hide the app from everyone else -----

        /// <summary>
        /// Sets the app's name before a desktop is set up, and afterwards takes the
        /// app's icon off the desktop of anyone logged in who is not the player.
        /// </summary>
        [HarmonyPatch(typeof(DesktopApp), "OnSetup")]
        public static class HideForOthers
        {
            [HarmonyPrefix]
            public static void Prefix()
            {
                try { BankAppInstaller.SetLabel(); }
                catch (Exception e) { Plugin.Log.LogWarning($"[cruncher] could not label the bank app: {e.Message}"); }
            }

            [HarmonyPostfix]
            public static void Postfix(DesktopApp __instance)
            {
                try
                {
                    Human me = __instance?.controller?.loggedInAs;
                    // Only the player keeps the icon. With no one logged in, it is removed as
                    // well.
                    if (me != null && me.isPlayer) return;

                    var icons = __instance.spawnedIcons;
                    if (icons == null) return;
                    // The list is walked backwards so that RemoveAt does not skip the icon after a
                    // removed one.
                    for (int i = icons.Count - 1; i >= 0; i--)
                    {
                        if (icons[i]?.preset == null || icons[i].preset.name != AppName) continue;
                        // Icons are laid out by position, so every icon after the removed
                        // one moves into the place of the one before it.
                        for (int j = icons.Count - 1; j > i; j--)
                            if (icons[j]?.rect != null && icons[j - 1]?.rect != null)
                                icons[j].rect.anchoredPosition = icons[j - 1].rect.anchoredPosition;
                        UnityEngine.Object.Destroy(icons[i].gameObject);
                        icons.RemoveAt(i);
                    }
                }
                catch (Exception e) { Plugin.Log.LogWarning($"[cruncher] could not hide the bank app: {e.Message}"); }
            }
        }
    }
}
