/*
 * Tests the rules under the bank and the app one at a time, mostly by calling them directly: how a
 * reason becomes a category and memo, when lines merge, how long a label lasts and which moves are
 * refused. They also cover how accounts close, how loans fall due and are paid, how old lines fold
 * and how a load restores or rebuilds the ledger. The last ones check how lines break into pages,
 * how the statistics are worked out and how money and days are written. Each test starts from the
 * base class's new game at $500, nine in the morning.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Ledger.Cruncher;
using Ledger.Model;
using UnityEngine;
using Xunit;

namespace Ledger.Tests;

/// <summary>The rules, branches and error paths the jobs rest on.</summary>
public class RuleTests : Play
{
    [Fact]
    public void CategoriesComeFromTheCallersPrefixOrTheReasonsRule()
    {
        // A reason starting 'ledger:' gives its category up to the first '|' and the rest as memo,
        // or an empty memo when there is no '|'. The prefix is matched case-sensitively, so
        // 'LEDGER:' is an unknown reason kept whole under Other.
        Assert.Equal(("Fines", "Parking", false), Categories.Of("ledger:Fines|Parking"));
        Assert.Equal(("A", "b|c", false), Categories.Of("ledger:A|b|c"));
        Assert.Equal(("Fines", "", false), Categories.Of("ledger:Fines"));
        Assert.Equal(("Other", "LEDGER:Fines|Parking", false), Categories.Of("LEDGER:Fines|Parking"));
        // Known reasons match in any case. The third value is set here only for the bonus reason,
        // the kind that merges in the next test.
        Assert.Equal(("Shopping", "Purchase", false), Categories.Of("PURCHASE"));
        Assert.Equal(("Information Bonuses", "Passcodes found", true), Categories.Of("moneyforpasscodes"));
        Assert.Equal(("Other", "Bribe", false), Categories.Of("Bribe"));
        // An empty or null reason gives Other and Unlabelled.
        Assert.Equal(("Other", "Unlabelled", false), Categories.Of(""));
        Assert.Equal(("Other", "Unlabelled", false), Categories.Of(null));
    }

    [Fact]
    public void OnlyARunOfOneBonusWithinAnHourOfItsFirstMerges()
    {
        // The bonuses at 9.0 and 9.6 merge into $100. The third, at 10.1, is 1.1 hours after the
        // first and starts its own line.
        Money(50, "moneyforaddresses");
        Hours(0.6f);
        Money(50, "moneyforaddresses");
        Hours(0.5f);
        Money(50, "moneyforaddresses");
        // A negative amount with the same reason does not merge. A passcode bonus after a purchase
        // starts its own line, and purchases never merge.
        Money(-20, "moneyforaddresses");
        Money(10, "moneyforpasscodes");
        Money(-1, "purchase");
        Money(10, "moneyforpasscodes");
        Money(-1, "purchase");
        Money(-1, "purchase");
        Assert.Equal(new[] { (100, 2), (50, 1), (-20, 1), (10, 1), (-1, 1), (10, 1), (-1, 1), (-1, 1) },
            Bank.Statement.Select(e => (e.Amount, e.Count)));
        // The merged line's balance is the one after its last change: 500 + 50 + 50.
        Assert.Equal(600, Bank.Statement[0].Balance);
    }

    [Fact]
    public void ALabelNamesTheChargeOfItsReasonOnItsFrameOrTheNext()
    {
        // A label survives the frame it was set on and one more: Coffee still names the charge
        // after one frame, while Tea expires after two.
        Bank.LabelNext("purchase", "Shopping", "Coffee");
        Loop.Run();
        Money(-2, "purchase");
        Bank.LabelNext("purchase", "Shopping", "Tea");
        Loop.Run(2);
        Money(-3, "purchase");
        Bank.LabelNext("purchase", "Shopping", "Cake");
        // A change with another reason leaves the label waiting. The next purchase takes it, and
        // the one after gets the plain memo.
        Money(4, "sell");
        Money(-5, "purchase");
        Money(-6, "purchase");
        Assert.Equal(new[] { "Coffee", "Purchase", "Sale", "Cake", "Purchase" }, Bank.Statement.Select(e => e.Memo));
    }

    [Fact]
    public void MovesThatCannotBeMadeAreRefusedAndLeaveNoTrace()
    {
        Bank.OpenAccount("t-rainy", "Rainy day", AccountKind.Withdrawable);
        // After this deposit main holds 480 and the account 20. So 481 is more than main holds and
        // 21 more than the account holds; zero, negative amounts and unknown ids are refused too.
        Assert.True(Bank.Deposit("t-rainy", 20));
        Assert.False(Bank.Deposit("t-none", 10));
        Assert.False(Bank.Deposit("t-rainy", 0));
        Assert.False(Bank.Deposit("t-rainy", 481));
        Assert.False(Bank.Withdraw("t-none", 10));
        Assert.False(Bank.Withdraw("t-rainy", -1));
        Assert.False(Bank.Withdraw("t-rainy", 21));
        Assert.False(Bank.Draw("t-none", 10, "Rent"));
        Assert.False(Bank.Draw("t-rainy", 0, "Rent"));
        Assert.False(Bank.Draw("t-rainy", 21, "Rent"));
        Assert.False(Bank.Credit("t-none", 10, "Tip"));
        Assert.False(Bank.Credit("t-rainy", -5, "Tip"));
        // Only the deposit's two lines exist, since no refusal posted anything.
        Assert.Equal((480, 20, 2), (Bank.Balance, Bank.GetAccount("t-rainy").Balance, Bank.Statement.Count));
    }

    [Fact]
    public void ClosingWithoutARefundKeepsTheMoneyAndAnEmptyAccountLeavesNoLine()
    {
        Bank.OpenAccount("t-stake", "Stake", AccountKind.Locked);
        Bank.OpenAccount("t-empty", "Empty", AccountKind.Withdrawable);
        Bank.Credit("t-stake", 40, "Bet");
        // Without a refund the $40 leaves the account, and the main balance stays at 500.
        Bank.CloseAccount("t-stake", false, "Lost");
        // Closing an empty account posts no line, and an unknown id changes nothing.
        Bank.CloseAccount("t-empty", true, "Done");
        Bank.CloseAccount("t-none", true, "Nothing");
        Assert.Empty(Bank.Accounts);
        Assert.Equal(500, Bank.Balance);
        Assert.Equal(new[] { ("t-stake", 40, 40, "Bet"), ("t-stake", -40, 0, "Lost") },
            Bank.Statement.Select(e => (e.Account, e.Amount, e.Balance, e.Memo)));
    }

    [Fact]
    public void ALoanIsDueADayAheadOwesAtMostWhatIsLeftAndIsNotPaidWhenShort()
    {
        // Money is now 500 + 150 + 80 = 730. Sharks' first $100 is due at 39, 30 hours ahead, so
        // it is Upcoming; a repayment of 0 leaves Lenders owing the whole 80.
        GameplayController.Instance.TakeLoan(Game.Company("Sharks"), 150, 100, 30f);
        GameplayController.Instance.TakeLoan(Game.Company("Lenders"), 80, 0, 50f);
        var (sharks, lenders) = (Bank.AllBills.First(), Bank.AllBills.Last());
        Assert.Equal((100, BillStatus.Upcoming, 80, BillStatus.Upcoming), (sharks.AmountDue, sharks.Status, lenders.AmountDue, lenders.Status));
        Hours(10f);
        // At 19 the Sharks due time is 20 hours away, under a day, so the status is Due.
        Assert.Equal(BillStatus.Due, sharks.Status);

        Assert.True(sharks.Pay());
        // Only 50 of the 150 is left, so the next amount due is 50, not 100.
        Assert.Equal(50, sharks.AmountDue);
        Money(-581, "purchase");
        // 630 - 581 leaves 49, one short. The refused payment keeps the amount and the due time of
        // 39 + 24 = 63 set by the first payment, and takes nothing.
        Assert.False(sharks.Pay());
        Assert.Equal((50, 63f, 49), (sharks.AmountDue, sharks.DueAt, Bank.Balance));
        Assert.False(lenders.Pay());

        Money(1, "Beg");
        // With exactly 50 the last payment goes through. It leaves the balance at 0, marks the
        // loan Paid and drops it from AllBills.
        Assert.True(sharks.Pay());
        Assert.Equal((BillStatus.Paid, 0, 0), (sharks.Status, sharks.AmountDue, Bank.Balance));
        Assert.Equal(new[] { lenders.Id }, Bank.AllBills.Select(b => b.Id));
    }

    [Fact]
    public void FoldingLeavesOneLinePerDayAccountAndCategoryOfWhatIsOlderThanKept()
    {
        Money(-10, "purchase");
        Money(50, "salary");
        Money(-20, "purchase");
        Bank.OpenAccount("t-jar", "Jar", AccountKind.Locked);
        Bank.Credit("t-jar", 5, "Tip");
        Money(10, "moneyforaddresses");
        Money(10, "moneyforaddresses");
        // The bonus two hours later starts its own line, so the first day has two bonus lines,
        // with counts 2 and 1.
        Hours(2f);
        Money(10, "moneyforaddresses");
        Hours(24f);
        Money(-7, "purchase");
        Hours(15 * 24f);
        Money(-1, "purchase");

        // The first day's lines fold into one per account and category, in the order each group
        // first appeared. Each folded line has the summed amount and count, the group's last
        // balance, and 'n transactions' (n the summed count) as memo when more than one line went
        // in. The later lines stay as they were.
        Journal.Fold();
        Assert.Equal(new[]
        {
            ("main", "Shopping", "2 transactions", -30, 520, 2), ("main", "Wages", "Pay", 50, 540, 1),
            ("t-jar", "Jar", "Tip", 5, 5, 1), ("main", "Information Bonuses", "3 transactions", 30, 550, 3),
            ("main", "Shopping", "Purchase", -7, 543, 1), ("main", "Shopping", "Purchase", -1, 542, 1),
        }, Bank.Statement.Select(e => (e.Account, e.Category, e.Memo, e.Amount, e.Balance, e.Count)));
    }

    [Fact]
    public void ALoadWithoutAReadableLedgerOpensItAndAStaleOneIsAdjusted()
    {
        Money(-100, "purchase");
        Game.Save("reconcile");
        var file = Path.Combine(Game.SavesFolder, "reconcile.data", "ledger.json");
        // A missing file, text that is not JSON and a JSON null each leave no ledger to read. So
        // the load starts a new ledger whose single line opens at the game's $400.
        foreach (var broken in new[] { null, "{ not json", "null" })
        {
            if (broken == null) File.Delete(file);
            else File.WriteAllText(file, broken);
            Game.Load("reconcile");
            Assert.Equal(new[] { ("Bank", "Opening balance", 400, 400) }, Bank.Statement.Select(e => (e.Category, e.Memo, e.Amount, e.Balance)));
        }

        // A readable ledger whose last balance, 450, differs from the game's 400 is kept and
        // followed by an adjustment for the difference. An entry with no account reads as the main
        // account's.
        File.WriteAllText(file, "{\"Entries\":[{\"T\":9,\"Amount\":-50,\"Balance\":450,\"Category\":\"Shopping\",\"Memo\":\"Purchase\"}]}");
        Game.Load("reconcile");
        Assert.Equal(new[] { ("main", "Purchase", -50, 450), ("main", "Adjustment", -50, 400) },
            Bank.Statement.Select(e => (e.Account, e.Memo, e.Amount, e.Balance)));
    }

    /// <summary>
    /// Writes each page as its lines' left text, with a gap as '_', lines joined by ',' and pages
    /// by ' | '.
    /// </summary>
    private static string Paged(List<Ui.Line> lines, int rows)
        => string.Join(" | ", Ui.Pages(lines, rows).Select(p => string.Join(",", p.Select(l => l.Kind == Ui.Kind.Gap ? "_" : l.Left))));

    [Fact]
    public void PagesKeepAStripWithItsLineNeverStartWithAGapAndAlwaysExist()
    {
        Ui.Line Text(string left) => Ui.Line.Text(left);
        var kept = Text("c");
        kept.KeepWithPrevious = true;
        // With three rows the strip would be last on the first page, so it moves to the next page
        // with the line under it.
        Assert.Equal("a,b | S,c,d", Paged(new() { Text("a"), Text("b"), Ui.Line.Strip("S"), Text("c"), Text("d") }, 3));
        // c must stay with b, so b moves to the second page.
        Assert.Equal("a | b,c", Paged(new() { Text("a"), Text("b"), kept }, 2));
        // A gap that would start a page is dropped, while a gap inside a page is kept.
        Assert.Equal("a,b | c", Paged(new() { Text("a"), Text("b"), Ui.Line.Gap(), Text("c") }, 2));
        Assert.Equal("a,_,b", Paged(new() { Text("a"), Ui.Line.Gap(), Text("b") }, 3));
        // Of three strips in a row, only the last moves to stay with the text line under it.
        Assert.Equal("S,T | U,a", Paged(new() { Ui.Line.Strip("S"), Ui.Line.Strip("T"), Ui.Line.Strip("U"), Text("a") }, 2));
        // An empty list still gives one empty page.
        Assert.Empty(Assert.Single(Ui.Pages(new(), 5)));
    }

    [Fact]
    public void StatisticsGiveThePaceOfSpendingAndTheBalanceAtTheCloseOfEachDay()
    {
        // The salary comes on day 1 and the $700 purchase eight days on, at 201. The $100 moved to
        // savings is not spending, so the last seven days show $700 spent, none earned, and $100 a
        // day. Main holds 1500 - 700 - 100 = 700, which lasts 7 days.
        Money(1000, "salary");
        Hours(8 * 24f);
        Money(-700, "purchase");
        Bank.OpenAccount("t-rainy", "Rainy day", AccountKind.Withdrawable);
        Bank.Deposit("t-rainy", 100);
        var header = new List<string>();
        var lines = new List<Ui.Line>();
        Statistics.Fill(header, lines);
        Assert.Equal(new[] { "Statistics", "7 days: earned $0, spent $700", "$100 a day, lasts ~7 days" }, header);
        var chart = lines.FindIndex(l => l.Kind == Ui.Kind.Columns);
        // Fourteen closing balances divided by the highest, 1500: five days before the game began
        // at 0, eight days at 1500, and today at 700.
        Assert.Equal(new[] { 0f, 0f, 0f, 0f, 0f, 1f, 1f, 1f, 1f, 1f, 1f, 1f, 1f, 700f / 1500f }, lines[chart].Values);
        // The chart starts five days before 1/1/79, and today's close is main's $700.
        Assert.Equal(("27/12/78", "today $700"), (lines[chart + 1].Left, lines[chart + 1].Right));

        Money(-750, "purchase");
        header.Clear();
        Statistics.Fill(header, lines);
        // With main at -$50 after this purchase, the pace line gives way to this text.
        Assert.Equal("Too little spent to tell a pace", header[2]);
    }

    [Fact]
    public void TurningPagesStaysWithinThePages()
    {
        var app = Made(new GameObject("Pages").AddComponent<BankApp>());
        app.Pages = 3;
        // Turns stop at the last page, 2 of pages 0 to 2, and at 0 going back; with no pages the
        // page stays 0.
        app.Turn(1);
        app.Turn(1);
        app.Turn(1);
        Assert.Equal(2, app.Page);
        app.Turn(-5);
        Assert.Equal(0, app.Page);
        app.Pages = 0;
        app.Turn(1);
        Assert.Equal(0, app.Page);
    }

    [Fact]
    public void MoneyIsWrittenWithItsSignBeforeTheCurrencyAndDaysCountFromMidnight()
    {
        // Amounts use the ',' grouping of the invariant culture the loader sets. Money writes zero
        // with no sign, while Signed writes '+$0'.
        Assert.Equal(("-$1,500", "$0", "+$0", "+$1,234", "-$5"),
            (BankApp.Money(-1500), BankApp.Money(0), BankApp.Signed(0), BankApp.Signed(1234), BankApp.Signed(-5)));
        // The clock reads 81, on the fourth day, which runs from 72 up to 96. So 95.9 is still
        // today, 100 is tomorrow and 71.9 yesterday; other days are written day/month/year, 40 on
        // the second day and 130 on the sixth.
        Hours(72f);
        Assert.Equal(new[] { "today", "today", "tomorrow", "yesterday", "2/1/79", "6/1/79" },
            new[] { 72f, 95.9f, 100f, 71.9f, 40f, 130f }.Select(t => BankApp.Day(t, 81f)));
    }
}
