using System;
using System.Collections.Generic;
using System.Linq;
using Ledger.Model;

namespace Ledger.Cruncher;

// The report: what the bank can show a client. How much came in and how much went out this week, the
// balance over the last two weeks as columns, and where a client stands. The game keeps no record of the
// balance, so the columns are the balance read back out of the statement: the last entry before each cut.
internal static class Statistics
{
    private const int MaxCategories = 6;

    internal static void Fill(List<string> header, List<Ui.Line> lines)
    {
        // Game time is in hours, so the 168 below is seven days of 24 hours.
        float now = SessionData.Instance.gameTime;
        List<Entry> account = Journal.Entries.Where(e => e.Account == "main").ToList();
        List<Entry> week = account.Where(e => e.T >= now - 168f && !BankApp.Internal(e)).ToList();
        // Spending entries are negative, so their sum is negated to give a positive total.
        int spent = -week.Where(e => e.Amount < 0).Sum(e => e.Amount);
        int earned = week.Where(e => e.Amount > 0).Sum(e => e.Amount);

        float perDay = spent / 7f;
        header.Add("Statistics");
        header.Add($"7 days: earned {BankApp.Money(earned)}, spent {BankApp.Money(spent)}");
        // The guard rules out dividing by zero and a negative day count. For example, 700 spent
        // gives 100 a day, and a balance of 1,050 lasts ~10 days, floored from 10.5.
        header.Add(perDay >= 1f && Bank.Balance > 0
            ? $"{BankApp.Money((int)Math.Round(perDay))} a day, lasts ~{Math.Floor(Bank.Balance / perDay):0} days"
            : "Too little spent to tell a pace");

        lines.Add(Ui.Line.Strip("Spent this week"));
        // Amounts are negated so each category total is positive. The largest comes first, and at
        // most MaxCategories are kept.
        List<(string Cat, int Amount)> categories = week.Where(e => e.Amount < 0)
            .GroupBy(e => e.Category).Select(g => (g.Key, -g.Sum(e => e.Amount)))
            .OrderByDescending(g => g.Item2).Take(MaxCategories).ToList();
        if (categories.Count == 0)
        {
            lines.Add(Ui.Line.Text("Nothing yet.", "", Ui.Grey));
        }

        // Bars are scaled to the largest category, which fills its whole track: 300 against a top
        // of 600 draws half a track. The 1 only keeps the divisor from being zero.
        int top = categories.Count > 0 ? categories.Max(g => g.Item2) : 1;
        foreach ((string cat, int amount) in categories)
        {
            lines.Add(new Ui.Line { Kind = Ui.Kind.Bar, Left = cat, Right = BankApp.Money(amount), Value = (float)amount / top, MidColour = Ui.Out });
        }

        lines.Add(Ui.Line.Strip("Balance, 14 days"));

        // Each column is the balance at the close of a day: the last entry before that day's midnight.
        float end = now - SessionData.Instance.decimalClock;
        List<int?> run = new();
        for (int d = 13; d >= 0; d--)
        {
            // d = 13 cuts at end − 288 and d = 0 cuts at end + 24. That makes 14 cuts, oldest
            // first, and the last column covers today up to now.
            float cut = end - (d - 1) * 24f;
            // This takes the last match in list order, so it is the closing balance only while the
            // journal runs oldest first. It is null for a day before the first entry.
            run.Add(account.LastOrDefault(e => e.T < cut)?.Balance);
        }

        if (run.All(b => b == null))
        {
            lines.Add(Ui.Line.Text("No history yet.", "", Ui.Grey));
        }
        else
        {
            // The top is at least 1, so the division is always defined. Days with no entry, and
            // negative balances, draw as empty columns.
            int highest = Math.Max(1, run.Max(b => b ?? 0));
            lines.Add(new Ui.Line
            {
                Kind = Ui.Kind.Columns,
                Values = run.Select(b => b == null ? 0f : (float)Math.Max(0, b.Value) / highest).ToList()
            });
            // Kept on the chart's page.
            lines.Add(new Ui.Line
            {
                Kind = Ui.Kind.Text,
                KeepWithPrevious = true,
                Left = BankApp.Date(end - 13 * 24f),
                Right = "today " + BankApp.Money(Bank.Balance),
                LeftColour = Ui.Grey,
                RightColour = Ui.Grey
            });
        }

        lines.Add(Ui.Line.Strip("Your standing"));
        int overdue = Bank.AllBills.Count(b => b.Status == BillStatus.Overdue);
        string standing = overdue switch { 0 => "Good", 1 => "Fair", _ => "Poor" };
        lines.Add(Ui.Line.Text("Credit standing", overdue > 0 ? $"{standing}, {overdue} overdue" : standing,
            rightColour: overdue > 0 ? Ui.Out : Ui.Ink));
        // A negative opening time means it is not known, so the row is left out.
        if (Journal.OpenedAt >= 0)
        {
            lines.Add(Ui.Line.Text("Customer since", BankApp.Date(Journal.OpenedAt)));
        }

        lines.Add(Ui.Line.Text("Base rate", $"{BaseRate():0.0}%"));
    }

    // The bank's base rate is fixed per city, from its seed.
    internal static float BaseRate()
    {
        // Falls back to the city name, then to empty text.
        string s = CityData.Instance?.seed ?? CityData.Instance?.cityName ?? "";
        int h = 17;
        foreach (char c in s)
        {
            // string.GetHashCode is randomised per process in .NET 6, so this hash is computed by
            // hand to keep one rate per seed across runs. Overflow wraps under default unchecked
            // arithmetic.
            h = h * 31 + c;
        }

        // h % 26 lies in −25..25, so the rate runs from 2.5 to 5.0 in steps of 0.1.
        return 2.5f + Math.Abs(h % 26) / 10f;
    }
}
