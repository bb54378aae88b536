using System;
using System.Collections.Generic;
using System.Linq;

namespace Ledger.Model;

internal static class Journal
{
    public static List<Entry> Entries { get; private set; } = [];
    public static Dictionary<string, Account> Accounts { get; private set; } = [];

    /// <summary>When the record began. Loans exist before we started listening.</summary>
    public static float OpenedAt { get; set; } = -1f;

    public static void Reset()
    {
        Entries = [];
        Accounts = [];
        // -1 means nothing has been recorded yet. The first Add sets it.
        OpenedAt = -1f;
    }

    public static void Load(List<Entry> entries, List<Account> accounts, float openedAt)
    {
        Entries = entries ?? [];
        // ToDictionary throws on a duplicate or null account id.
        Accounts = (accounts ?? []).ToDictionary(a => a.Id);
        OpenedAt = openedAt;
    }

    internal static int MainBalance =>
        GameplayController.Instance != null ? GameplayController.Instance.money : 0;

    private static float Now => SessionData.Instance != null ? SessionData.Instance.gameTime : 0f;

    /// <summary>
    /// Record a finished transaction, merging into the previous entry when it is
    /// the same kind of thing a moment earlier: three addresses found one after
    /// another are one line. Only consecutive ones merge, so a purchase between
    /// them keeps them apart.
    /// </summary>
    public static Entry Add(string account, int amount, int balance, string category, string memo, string reason = "", bool merge = false)
    {
        var t = Now;

        if (merge && Entries.Count > 0)
        {
            var last = Entries[^1];
            // The one-hour window runs from the first entry of the run, because last.T is never
            // moved. For example, +50 at 10.0 and +50 at 10.6 become one +100 row with Count 2,
            // while +50 at 11.1 starts a new row. An amount of the opposite sign also starts a new
            // row.
            if (last.Account == account && last.Category == category && last.Memo == memo
                && Math.Sign(last.Amount) == Math.Sign(amount) && t - last.T < 1f)
            {
                last.Amount += amount;
                last.Balance = balance;
                last.Count++;
                // Handlers receive the same Entry object again, now with the merged totals.
                Bank.RaisePosted(last);
                return last;
            }
        }

        var entry = new Entry
        {
            T = t, Account = account, Amount = amount, Balance = balance,
            Category = category, Memo = memo, Reason = reason,
        };
        Entries.Add(entry);

        if (OpenedAt < 0) OpenedAt = t;

        Plugin.Debug($"[ledger] {account} {amount:+#;-#;0} → {balance} | {category} | {memo} | reason '{reason}'");
        Bank.RaisePosted(entry);
        return entry;
    }

    /// <summary>
    /// Older transactions become one line per account, day and category - enough
    /// to land on the right day in a table of days.
    /// </summary>
    public static void Fold()
    {
        // Day index is floor(T / 24), so T = 30 falls on day 1. A group of one is kept as it is. A
        // larger group takes the time and balance of its last entry and drops its reason. Counts
        // are summed rather than tallied, so folding rows that were already folded keeps the
        // totals right.
        var cutoff = Now - Plugin.Cfg.KeepDays.Value * 24f;
        var old = Entries.Where(e => e.T < cutoff).ToList();
        if (old.Count == 0) return;

        Entries = old
            .GroupBy(e => ((int)Math.Floor(e.T / 24f), e.Account, e.Category))
            .Select(g =>
            {
                var each = g.OrderBy(e => e.T).ToList();
                if (each.Count == 1) return each[0];

                var count = each.Sum(e => e.Count);
                return new Entry
                {
                    T = each[^1].T,
                    Account = g.Key.Account,
                    Amount = each.Sum(e => e.Amount),
                    Balance = each[^1].Balance,
                    Category = g.Key.Category,
                    Memo = $"{count} transactions",
                    Count = count,
                };
            })
            .Concat(Entries.Where(e => e.T >= cutoff))
            .OrderBy(e => e.T)
            .ToList();
    }
}
