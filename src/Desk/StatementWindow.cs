/*
 * Creates bank statement evidence from the ledger and fills the game's statement window with it.
 * Print picks an unused evidence ID, stores a snapshot of the latest main-account journal lines
 * and the fee line under that ID, then creates the evidence from a found preset and opens its
 * window. When the game runs CheckEnabled on a statement content controller, the Harmony prefix
 * reads the window's evidence ID. IDs with the ledger prefix are rebuilt from their stored
 * snapshot, or from a fresh one without a fee line if none is stored. All other IDs run the game's
 * own code.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using HarmonyLib;

using UnityEngine;
using UnityEngine.UI;

using TMPro;

using Ledger.Cruncher;
using Ledger.Model;

namespace Ledger.Desk
{
    /// <summary>
    /// The evidence app the desk prints into.
    ///
    /// Entries are laid down when the statement is printed.
    /// </summary>
    internal static class StatementWindow
    {
        private const string Preset = "BankStatement";
        private const string IdPrefix = "ledger_statement_";

        private const int MaxRows = 14;
        /// <summary>
        /// Cap on statement lines. One fewer journal line is taken when a fee line is appended, so
        /// the total stays at 13.
        /// </summary>
        private const int MaxLines = 13;

        /// <summary>
        /// Keyed by evidence ID, held only in memory, and never pruned.
        /// </summary>
        private static readonly Dictionary<string, Snapshot> Printed = new();
        /// <summary>
        /// Starts at 0 on every run. The loop in Print skips IDs already present in the game's
        /// evidence dictionary.
        /// </summary>
        private static int _counter;

        internal const string FeeMemo = "Bank statement";

        /// <summary>
        /// Runs the full preset lookup on each access.
        /// </summary>
        internal static bool CanPrint
        {
            get { return FindPreset() != null; }
        }

        internal static void Print(int fee)
        {
            var preset = FindPreset();
            if (preset == null)
            {
                Plugin.Log.LogWarning($"[desk] no evidence preset for '{Preset}', no statement window.");
                return;
            }

            var player = Player.Instance;
            string id;
            do
            {
                // Post-increment. If ledger_statement_0 is taken, the loop tries
                // ledger_statement_1 next, and so on, leaving the counter past the chosen ID.
                id = IdPrefix + _counter++;
            }
            while (GameplayController.Instance.evidenceDictionary.ContainsKey(id));

            // Stored before the evidence and window exist, so the fill patch can find it when the
            // window's content is enabled. It stays stored even if evidence creation fails below.
            Printed[id] = Take(fee);

            var evidence = EvidenceCreator.Instance.CreateEvidence(
                preset, id, null, player,
                null, player, null, false, null);

            if (evidence == null)
            {
                Plugin.Log.LogWarning("[desk] could not create the statement evidence.");
                return;
            }

            InterfaceController.Instance.SpawnWindow(
                evidence, Evidence.DataKey.name, null, "", false, true,
                Vector2.zero, null, null, null, true);

            Plugin.Debug($"[desk] printed statement {id} on preset {preset.name}, {Printed[id].Lines.Count} lines.");
        }

        /// <summary>
        /// Resolved at call time. The preset is referenced only, never
        /// created or destroyed.
        /// </summary>
        private static EvidencePreset FindPreset()
        {
            // Lookup order: an exact evidence-preset key, then the evidence spawned by an object
            // preset with that key, then any evidence preset whose name contains the key. In the
            // last case, dictionary order decides between several matches.
            var tb = Toolbox.Instance;
            if (tb.evidencePresetDictionary.TryGetValue(Preset, out var e)
                && e != null)
            {
                return e;
            }

            if (tb.objectPresetDictionary.TryGetValue(Preset, out var o)
                && o?.spawnEvidence != null)
            {
                return o.spawnEvidence;
            }

            // Last resort: an evidence preset whose name carries the preset
            // name.
            foreach (var kv in tb.evidencePresetDictionary)
            {
                if (kv.Value != null && kv.Value.name.Contains(Preset))
                {
                    return kv.Value;
                }
            }

            return null;
        }

        private static Snapshot Take(int fee = 0)
        {
            // Keeps only the main account, takes the last 12 entries when a fee is charged and 13
            // otherwise, and keeps each entry's own recorded balance.
            var lines = Journal.Entries
                .Where(e => e.Account == "main")
                .TakeLast(fee > 0 ? MaxLines - 1 : MaxLines)
                .Select(e => new Line(
                    $"{ShortDate(e.T)} {Describe(e)}",
                    e.Amount,
                    e.Balance))
                .ToList();

            var balance = Bank.Balance;

            if (fee > 0)
            {
                // The fee line shows the balance after the fee. For example, a balance of 200 and
                // a fee of 15 gives a line of -15 with a balance of 185.
                balance -= fee;
                lines.Add(new Line($"{ShortDate(SessionData.Instance.gameTime)} Bank statement", -fee, balance));
            }

            // The header carries the holder and the full game date, unlike the shortened dates on
            // the lines.
            return new Snapshot($"{BankApp.Holder()}, {BankApp.Date(SessionData.Instance.gameTime)}", lines);
        }

        private static string ShortDate(float t)
        {
            // Drops the part after the last '/' so the entry date fits the
            // narrow date column.
            var full = BankApp.Date(t);
            var i = full.LastIndexOf('/');
            // A value of the form a/b/c becomes a/b. A string with no '/', or with '/' only at
            // index 0, is returned whole.
            return i > 0 ? full.Substring(0, i) : full;
        }

        private static string Describe(Entry e)
        {
            // The memo where there is one, the category otherwise.
            var memo = BankApp.Memo(e);
            return !string.IsNullOrEmpty(memo) ? memo : e.Category;
        }

        private static Snapshot For(BankStatementContentController c)
        {
            // Returns null for windows without evidence or with non-ledger IDs, which tells the
            // prefix to let the game's code run.
            var id = c.parentWindow?.passedEvidence?.evID;
            return id != null && id.StartsWith(IdPrefix)
                ? Printed.TryGetValue(id, out var s) ? s : Take()
                : null;
        }

        private static BankStatementEntryController Spawn(
            BankStatementContentController c,
            Transform parent,
            string text,
            int amount,
            int balance)
        {
            // The spawned row is added to spawnedEntries, so the next Build destroys it.
            var go = UnityEngine.Object.Instantiate(c.entryPrefab, parent);
            var entry = go.GetComponent<BankStatementEntryController>();
            if (entry == null) return null;

            entry.Setup(text, amount, balance);

            // One line per entry: a description that does not fit is cut
            // with an ellipsis.
            if (entry.descriptionText != null)
            {
                entry.descriptionText.enableWordWrapping = false;
                entry.descriptionText.overflowMode = TextOverflowModes.Ellipsis;
            }

            c.spawnedEntries.Add(entry);
            return entry;
        }

        private static void Build(BankStatementContentController c, Snapshot s)
        {
            // Rows from an earlier build are destroyed first, so repeated enabling does not stack
            // duplicate lines.
            foreach (var row in c.spawnedEntries)
            {
                if (row != null) UnityEngine.Object.Destroy(row.gameObject);
            }
            c.spawnedEntries.Clear();

            if (c.descriptionText != null) c.descriptionText.text = "";

            var parent = c.entryLayoutGroup.transform;

            // The header row is spawned with zero amounts, then its amount and balance fields are
            // blanked so only the header text shows.
            var account = Spawn(c, parent, s.Header, 0, 0);
            if (account != null)
            {
                if (account.amountText != null) account.amountText.text = "";
                if (account.balanceText != null) account.balanceText.text = "";
            }

            foreach (var line in s.Lines)
            {
                Spawn(c, parent, line.Text, line.Amount, line.Balance);
            }
        }

        /// <summary>The statement's header and printed lines.</summary>
        private sealed record Snapshot(string Header, List<Line> Lines);

        private sealed record Line(string Text, int Amount, int Balance);

        /// <summary>
        /// Fills the statement window for statements printed at the desk;
        /// other statements keep the game's behaviour.
        /// </summary>
        [HarmonyPatch(typeof(BankStatementContentController), nameof(BankStatementContentController.CheckEnabled))]
        internal static class Fill
        {
            /// <summary>
            /// For ledger statements the original CheckEnabled is skipped, even when Build throws.
            /// The exception is only logged.
            /// </summary>
            [HarmonyPrefix]
            private static bool Prefix(BankStatementContentController __instance)
            {
                try
                {
                    var snapshot = For(__instance);
                    if (snapshot == null) return true;

                    Build(__instance, snapshot);
                }
                catch (Exception e)
                {
                    Plugin.Log.LogError($"[desk] statement window: {e}");
                }

                return false;
            }
        }
    }
}
