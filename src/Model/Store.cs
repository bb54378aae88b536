/*
 * Saves and restores the ledger journal as a JSON file beside each save game and keeps the journal
 * in line with the bank balance. Hook subscribes to the save-game events. A new game resets the
 * journal and clears bills. Before a load, Loading is set and bills are cleared. After a load,
 * Loading is cleared, the journal is reset, the file is read if present, and the journal is
 * reconciled. Saving folds the journal and writes it, and deleting a save removes its file.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.Json;

using SaveGame = SOD.Common.Lib.SaveGame;

namespace Ledger.Model
{
    /// <summary>
    /// Persists the ledger per save.
    /// </summary>
    internal static class Store
    {
        private const string FileName = "ledger.json";

        /// <summary>
        /// True from the before-load event until after-load begins.
        /// </summary>
        internal static bool Loading { get; private set; }

        internal static void Hook()
        {
            SaveGame.OnBeforeNewGame += (_, _) => { Journal.Reset(); Bank.ClearBills(); };
            SaveGame.OnBeforeLoad += (_, _) => { Loading = true; Bank.ClearBills(); };
            SaveGame.OnAfterLoad += OnAfterLoad;
            SaveGame.OnBeforeSave += OnBeforeSave;
            SaveGame.OnBeforeDelete += OnBeforeDelete;
        }

        private static string PathFor(SOD.Common.Helpers.SaveGameArgs args)
        {
            return SaveGame.GetSaveGameDataPath(args, FileName);
        }

        private static void OnBeforeSave(object sender, SOD.Common.Helpers.SaveGameArgs e)
        {
            try
            {
                Journal.Fold();

                var data = new Saved
                {
                    Entries = Journal.Entries,
                    Accounts = Journal.Accounts.Values.ToList(),
                    OpenedAt = Journal.OpenedAt,
                };
                // Overwrites any earlier file. A write failure is only logged and does not stop
                // the game's own save.
                File.WriteAllText(PathFor(e), JsonSerializer.Serialize(data));
            }
            catch (Exception ex)
            {
                Plugin.Log.LogError($"[ledger] failed to save: {ex.Message}");
            }
        }

        private static void OnAfterLoad(object sender, SOD.Common.Helpers.SaveGameArgs e)
        {
            Loading = false;
            // Resetting first means a missing or unreadable file leaves an empty journal, which
            // Reconcile then opens with the current balance.
            Journal.Reset();

            var path = PathFor(e);
            if (File.Exists(path))
            {
                try
                {
                    var data = JsonSerializer.Deserialize<Saved>(File.ReadAllText(path));
                    // Null data passes null lists and an OpenedAt of -1, the same value Saved
                    // defaults to.
                    Journal.Load(data?.Entries, data?.Accounts, data?.OpenedAt ?? -1f);
                }
                catch (Exception ex)
                {
                    Plugin.Log.LogError($"[ledger] unreadable save data, starting clean: {ex.Message}");
                }
            }

            Reconcile();
        }

        /// <summary>
        /// The ledger only becomes the bank once its balance is backed by the
        /// real number, and the reconcile entry records the gap.
        /// </summary>
        internal static void Reconcile()
        {
            // An empty main account gets one opening entry of the whole balance. Otherwise a
            // mismatch adds the difference. For example, a last recorded balance of 500 against an
            // actual 620 adds an Adjustment of +120 at balance 620.
            var actual = Journal.MainBalance;
            var last = Journal.Entries.LastOrDefault(x => x.Account == "main");

            if (last == null)
            {
                Journal.Add("main", actual, actual, "Bank", "Opening balance");
                return;
            }

            if (last.Balance != actual)
            {
                Journal.Add("main", actual - last.Balance, actual, "Bank", "Adjustment");
            }
        }

        private static void OnBeforeDelete(object sender, SOD.Common.Helpers.SaveGameArgs e)
        {
            var path = PathFor(e);
            if (File.Exists(path)) File.Delete(path);
        }

        private class Saved
        {
            public List<Entry> Entries { get; set; }
            public List<Account> Accounts { get; set; }
            /// <summary>
            /// The -1 default also applies to files written without this field.
            /// </summary>
            public float OpenedAt { get; set; } = -1f;
        }
    }
}
