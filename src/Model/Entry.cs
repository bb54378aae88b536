namespace Ledger.Model;

/// <summary>
/// One completed transaction. <see cref="Account"/> says whose books it is in;
/// <see cref="Amount"/> is what has actually moved.
/// </summary>
public class Entry
{
    /// <summary>
    /// In-game hours, the unit Journal.Fold divides by 24 to find the day.
    /// </summary>
    public float T { get; set; }
    public string Account { get; set; } = Bank.Main;
    public int Amount { get; set; }
    /// <summary>
    /// The account's balance just after this entry.
    /// </summary>
    public int Balance { get; set; }
    public string Category { get; set; } = Categories.Other;
    public string Memo { get; set; } = "";
    public string Reason { get; set; } = "";
    /// <summary>
    /// How many transactions this row stands for, whether merged on arrival or folded later. It is
    /// 1 for a single one.
    /// </summary>
    public int Count { get; set; } = 1;
}

/// <summary>
/// An account of the mod's own, separate from the main balance all around the
/// world. It has a balance and a history, appears on the statement, and nothing
/// else in the world knows about it, so other mods are free to adopt the idea:
/// a program's schedule with its uptime credit, a locker on a known sum.
///
/// <para>
/// Locked accounts refuse withdrawals to the main account, which is usually the
/// shape of one of those things: money put in stays there until the mod that
/// owns the account draws on it or closes it.
/// </para>
/// </summary>
public class Account
{
    /// <summary>A stable id chosen by the mod, e.g. "mymod-locker".</summary>
    public string Id { get; set; } = "";
    public string Title { get; set; } = "";

    /// <summary>
    /// Withdrawable accounts move back to the main account on request.
    /// Locked ones don't - use them for things the player
    /// shouldn't be able to cash out on a whim.
    /// </summary>
    public AccountKind Kind { get; set; }

    /// <summary>
    /// Settable directly. Only the Bank methods check that it stays non-negative.
    /// </summary>
    public int Balance { get; set; }
    public float OpenedAt { get; set; }
}

/// <summary>
/// Withdrawable is the default value, so an Account whose Kind is never set can be withdrawn from.
/// </summary>
public enum AccountKind { Withdrawable, Locked }
