using System;
using System.Collections.Generic;

namespace Ledger.Model;

/// <summary>
/// Where a charge says what it was for, the game's own phrasing, and what category
/// the statement groups it under. Patches never mention any of this: they let the
/// game call AddMoney and record whatever reason string it was given.
/// </summary>
public static class Categories
{
    public const string Shopping = "Shopping";
    public const string Services = "Services";
    public const string Property = "Property";
    public const string Furniture = "Furniture";
    public const string CaseWork = "Case Work";
    public const string Information = "Information Bonuses";
    public const string SyncDisks = "Sync Disks";
    public const string Loans = "Loans";
    public const string Fines = "Fines";
    public const string Theft = "Theft";
    public const string Wages = "Wages";
    public const string Transfers = "Transfers";
    public const string Bank = "Bank";
    public const string Other = "Other";

    /// <summary>
    /// Prefixed onto a charge by mods that know what it is for (see Bank.Post),
    /// so the statement reads in their words rather than the game's.
    /// </summary>
    public const string ReasonPrefix = "ledger:";

    /// <summary>
    /// Keys are the reason strings the game passes to AddMoney, matched case-insensitively. Only
    /// the information bonuses merge, since they arrive in quick runs of the same kind.
    /// </summary>
    private static readonly Dictionary<string, Rule> Rules = new(StringComparer.OrdinalIgnoreCase)
    {
        ["purchase"] = new(Shopping, "Purchase"),
        ["sell"] = new(Shopping, "Sale"),

        ["Action cost"] = new(Services, "Machine or service"),
        ["dialog_cost"] = new(Services, "Paid service"),
        ["payphone"] = new(Services, "Payphone"),

        ["Property purchase"] = new(Property, "Property purchase"),
        ["furniture purchase"] = new(Furniture, "Furniture"),
        ["decor purchase"] = new(Furniture, "Decor"),
        ["Sell furniture"] = new(Furniture, "Furniture sold"),

        ["case reward"] = new(CaseWork, "Case reward"),
        ["case penalty"] = new(CaseWork, "Case penalty"),
        ["Complete lost and found"] = new(CaseWork, "Lost and found reward"),
        ["Cover up complete"] = new(CaseWork, "Cover-up payment"),
        ["corpsabotage"] = new(CaseWork, "Corporate sabotage"),
        ["Acquire name"] = new(CaseWork, "Name lookup"),

        ["moneyforaddresses"] = new(Information, "New addresses", Merge: true),
        ["moneyforpasscodes"] = new(Information, "Passcodes found", Merge: true),
        ["moneyforblueprints"] = new(Information, "Blueprints explored", Merge: true),
        ["moneyforducts"] = new(Information, "Air ducts found", Merge: true),
        ["readingformoney"] = new(Information, "Reading", Merge: true),
        ["readingforstreetcleaning"] = new(Information, "Street cleaning", Merge: true),
        ["Hygeine photo"] = new(Information, "Hygiene photos", Merge: true),

        ["sync disk"] = new(SyncDisks, "Sync disk"),
        ["Uninstall sync disk"] = new(SyncDisks, "Sync disk removal"),

        ["Loan"] = new(Loans, "Loan received"),
        ["Debt payoff"] = new(Loans, "Loan repayment"),

        ["fines"] = new(Fines, "Fines paid"),

        ["Mugged"] = new(Theft, "Mugged"),
        ["stolen from wallet"] = new(Theft, "Taken from a wallet"),
        ["Stolen from briefcase"] = new(Theft, "Taken from a briefcase"),
        ["Put in briefcase"] = new(Theft, "Left in a briefcase"),

        ["Thrown coin"] = new(Other, "Coin thrown"),
        ["Beg"] = new(Other, "Begging"),
        ["Starch pitch"] = new(Other, "Starch pitch"),
        ["Starch give"] = new(Other, "Starch"),

        ["salary"] = new(Wages, "Pay"),
    };

    /// <summary>What this reason means. Unknown ones land in Other, with the reason as the memo.</summary>
    public static (string Category, string Memo, bool Merge) Of(string reason)
    {
        // A null reason is treated as empty and becomes "Unlabelled" below.
        reason ??= "";
        // A charge that said what it was for: category|memo, and it is never
        // merged into the one before it.
        if (reason.StartsWith(ReasonPrefix, StringComparison.Ordinal))
        {
            // The prefix itself is matched case-sensitively. "ledger:Fines|Parking" gives
            // ("Fines", "Parking"). "ledger:Fines" gives ("Fines", ""). "ledger:A|b|c" gives ("A",
            // "b|c").
            var rest = reason[ReasonPrefix.Length..];
            var split = rest.IndexOf('|');
            return split >= 0 ? (rest[..split], rest[(split + 1)..], false) : (rest, "", false);
        }
        if (Rules.TryGetValue(reason, out var rule)) return (rule.Category, rule.Memo, rule.Merge);
        // An unknown reason is kept as the memo, so the game's wording still shows on the
        // statement.
        return (Other, reason.Length == 0 ? "Unlabelled" : reason, false);
    }

    private record Rule(string Category, string Memo, bool Merge = false);
}
