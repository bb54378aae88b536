using System.Collections.Generic;
using System.Linq;
using BepInEx.Core.Logging.Interpolation;
using Ledger.Model;

namespace Ledger;

/// <summary>
/// The interface every other mod uses. It is the only part of this mod another
/// one needs to know about.
///
/// <para>
/// <b>Post</b> is a charge: vending change, a hack, a favour, a sell-back,
/// anything that changes the main balance. It is recorded under the category
/// and memo you give it.
/// <c>Bank.Post(-3, "Fines", "Parking")</c> is all it takes.
/// </para>
///
/// <para>
/// <b>Draw / Credit</b> take money out of or put money into one of the accounts
/// without touching the main balance: the cut a fixer keeps, a stake put down,
/// a deposit on a locker.
/// </para>
///
/// <para>
/// <b>OpenAccount</b> gives you accounts to open and close: a disk pays its memory cost
/// into one when chosen and refunds when removed; a quest holds a stake and
/// refunds or keeps it. They appear on the statement like the main account,
/// and nothing else in the world sees them.
/// </para>
///
/// <para>
/// <b>RegisterBill</b> is for recurring things bespoke to you - a rent, a fee,
/// a subscription. The vanilla loans are listed alongside them.
/// </para>
/// </summary>
public static class Bank
{
    /// <summary>The account everything spendable sits in. The default for Post and the result for Balance.</summary>
    public const string Main = "main";

    // --- charges, which carry their own narration --------------------------

    public static event System.Action<Entry> Posted;

    /// <summary>
    /// A handler that throws is logged and swallowed, so a failing subscriber cannot abort the
    /// recording or the charge that raised it.
    /// </summary>
    internal static void RaisePosted(Entry entry)
    {
        try { Posted?.Invoke(entry); }
        catch (System.Exception e) { Plugin.Log.LogWarning($"[ledger] a Posted handler failed: {e.Message}"); }
    }

    /// <summary>
    /// This is the game's own money, not a sum of entries. It is 0 while no GameplayController
    /// exists.
    /// </summary>
    public static int Balance => Journal.MainBalance;

    public static IReadOnlyList<Entry> Statement => Journal.Entries;

    /// <summary>
    /// What the current charge is being made for. Lets a charge say what is being
    /// bought: a locker, a flat, a DNA purge. Owned by whoever is in the middle
    /// of the transaction, and a nested transaction cannot leak into it because
    /// the innermost one disposes.
    /// </summary>
    private static readonly Stack<(string, string)> Contexts = new();

    private static readonly Dictionary<string, IBill> BillsById = new();

    internal static (string category, string memo)? CurrentContext =>
        Contexts.Count > 0 ? Contexts.Peek() : null;

    /// <summary>
    /// The charge a shop is about to make says what it is for. It is only valid
    /// for a charge this frame or the next - if none comes the label is dropped, so
    /// it can never end up describing a different, later transaction.
    /// </summary>
    internal static void LabelNext(string reason, string category, string memo)
        => _next = (reason, category, memo, UnityEngine.Time.frameCount);

    /// <summary>
    /// A label lasts for its own frame and the next. Set on frame 100, it can be taken on 101 but
    /// is dropped on 102. The age check runs before the reason check, so a stale label is cleared
    /// even when the reason does not match. A fresh label with the wrong reason stays for the
    /// charge it was meant for.
    /// </summary>
    internal static (string category, string memo)? TakeLabel(string reason)
    {
        if (_next is not { } next) return null;
        var (due, category, memo, frame) = next;
        if (UnityEngine.Time.frameCount - frame > 1) { _next = null; return null; }
        if (reason != due) return null;
        _next = null;
        return (category, memo);
    }

    private static (string reason, string category, string memo, int frame)? _next;

    /// <summary>Closes the context it was handed out for, once.</summary>
    private sealed class Pop : System.IDisposable
    {
        /// <summary>
        /// Makes a second Dispose a no-op. Without it, disposing twice would pop an outer context
        /// too.
        /// </summary>
        private bool _done;

        public void Dispose()
        {
            if (_done) return;
            _done = true;
            // Guards against popping an empty stack, which would throw.
            if (Contexts.Count > 0) Contexts.Pop();
        }
    }

    /// <summary>
    /// What the next charge made inside it is for. Opening nested contexts is
    /// expected; the innermost one is the current one until it is disposed.
    /// </summary>
    public static System.IDisposable Context(string category, string memo)
    {
        Contexts.Push((category, memo));
        return new Pop();
    }

    /// <summary>
    /// Charge the main account for something and say what it was for. A zero
    /// amount is a no-op rather than a row saying nothing happened.
    /// </summary>
    public static void Post(int amount, string category, string memo)
    {
        // A zero amount, or no game controller, returns before anything is recorded. The context
        // wraps AddMoney so the recorder can see category and memo during that call, and the using
        // block pops it even if AddMoney throws. The reason becomes "ledger:category|memo" and
        // Categories.Of splits it at the first '|', so a category must not contain '|' while a
        // memo may.
        if (amount == 0 || GameplayController.Instance == null) return;
        using (Context(category, memo))
            GameplayController.Instance.AddMoney(amount, true, $"{Categories.ReasonPrefix}{category}|{memo}");
    }

    // --- accounts ----------------------------------------------------------

    /// <summary>
    /// Open an account. Opening one that already exists returns it with its
    /// balance intact, so any mod can call this every time it starts.
    /// </summary>
    public static Account OpenAccount(string id, string title, AccountKind kind)
    {
        // An existing account gets the new title but keeps its kind, balance and opening time.
        if (Journal.Accounts.TryGetValue(id, out var existing))
        {
            existing.Title = title;
            return existing;
        }
        var account = new Account { Id = id, Title = title, Kind = kind, OpenedAt = SessionData.Instance?.gameTime ?? 0f };
        Journal.Accounts[id] = account;
        Plugin.Debug($"[ledger] opened account {id} ({kind}) '{title}'");
        return account;
    }

    public static Account GetAccount(string id)
        => Journal.Accounts.TryGetValue(id, out var a) ? a : null;

    public static IEnumerable<Account> Accounts => Journal.Accounts.Values;

    /// <summary>Move money from the main account into one of its accounts.</summary>
    public static bool Deposit(string id, int amount)
    {
        // With no GameplayController, Balance is 0, so any positive amount fails here before Post
        // could silently skip the charge. The main side is charged before the target is credited.
        var target = GetAccount(id);
        if (target is null || amount <= 0 || Balance < amount) return false;
        Post(-amount, Categories.Transfers, $"To {target.Title}");
        target.Balance += amount;
        Journal.Add(id, amount, target.Balance, Categories.Transfers, "From main account", "");
        return true;
    }

    /// <summary>Move money out of one of its accounts into the main one. Locked accounts refuse.</summary>
    public static bool Withdraw(string id, int amount)
    {
        // The account is debited and recorded before the main account is credited. With no
        // GameplayController, Post could not credit it, so the withdrawal is refused.
        var account = GetAccount(id);
        if (account is null || account.Kind != AccountKind.Withdrawable || amount <= 0 || account.Balance < amount
            || GameplayController.Instance == null)
            return false;
        account.Balance -= amount;
        Journal.Add(id, -amount, account.Balance, Categories.Transfers, "To main account", "");
        Post(amount, Categories.Transfers, $"From {account.Title}");
        return true;
    }

    /// <summary>
    /// Spend out of an account that is not the main one: a program's schedule
    /// bought with its uptime credit, a locker paid off a known sum, a stake.
    /// Refuses when the account is short.
    /// </summary>
    public static bool Draw(string id, int amount, string memo)
    {
        // Works on Locked accounts too. The money leaves this mod's books without reaching the
        // main account, and the row is filed under the account's title.
        var account = GetAccount(id);
        if (account is null || amount <= 0 || account.Balance < amount) return false;
        account.Balance -= amount;
        Journal.Add(id, -amount, account.Balance, account.Title, memo, "");
        return true;
    }

    /// <summary>Put money straight into an account. For work completed elsewhere, or earnings ignored by the game.</summary>
    public static bool Credit(string id, int amount, string memo)
    {
        var account = GetAccount(id);
        if (account is null || amount <= 0) return false;
        account.Balance += amount;
        Journal.Add(id, amount, account.Balance, account.Title, memo, "");
        return true;
    }

    /// <summary>
    /// Close an account, optionally refunding what is in it. Whatever was there
    /// is recorded, so an account that came and went still balances the books.
    /// </summary>
    public static void CloseAccount(string id, bool refund, string memo)
    {
        var account = GetAccount(id);
        // With no GameplayController, Post could not pay a refund, so an account with money in it stays open.
        if (account is null || refund && account.Balance > 0 && GameplayController.Instance == null) return;
        // A balance of zero or less records no row. Without a refund the money is recorded as
        // leaving and goes nowhere. The account is removed in both cases.
        var left = account.Balance;
        if (left > 0)
        {
            account.Balance = 0;
            Journal.Add(id, -left, 0, account.Title, memo, "");
            if (refund) Post(left, Categories.Transfers, $"Refund from {account.Title}");
        }
        Journal.Accounts.Remove(id);
        Plugin.Debug($"[ledger] closed account {id}, {(refund ? "refunded" : "kept")} {left}");
    }

    // --- bills -------------------------------------------------------------

    public static void RegisterBill(IBill bill) => BillsById[bill.Id] = bill;

    /// <summary>
    /// Registering a bill with an existing id replaces it.
    /// </summary>
    public static void UnregisterBill(string id) => BillsById.Remove(id);

    internal static void ClearBills() => BillsById.Clear();

    /// <summary>
    /// Registered bills only, soonest due first. AllBills adds the loans.
    /// </summary>
    public static IEnumerable<IBill> Bills
        => BillsById.Values.OrderBy(b => b.DueAt);

    /// <summary>Every bill the app shows: registered ones plus the loans.</summary>
    internal static IEnumerable<IBill> AllBills
        => BillsById.Values.Concat(LoanBills.Current()).OrderBy(b => b.DueAt);
}
