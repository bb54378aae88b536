/*
 * Drives the Ledger app on the player's Cruncher only through what the screen shows and what can
 * be clicked. Each test sets up money, accounts and loans through the game or the bank, then opens
 * the app in one look. It then reads the screen rows and clicks their text to check the statement
 * filter, paging, transfers, bills and statistics. The last test checks that another person's
 * computer shows only a locked screen in every look.
 */
using Ledger.Cruncher;
using Ledger.Model;
using UnityEngine;
using Xunit;

namespace Ledger.Tests;

/// <summary>The Ledger app on a Cruncher, read and clicked the way the player does, in each look.</summary>
public class AppTests : Play
{
    [Fact]
    public void TheSystemLookFiltersTheStatementAndMovesMoneyBetweenAccounts()
    {
        // $500 less 490 plus 30 leaves the $40 balance checked below, and the account opened next
        // is still empty.
        Money(-490, "purchase");
        Money(30, "salary");
        Bank.OpenAccount("t-rainy", "Rainy day", AccountKind.Withdrawable);
        var computer = OpenLedger(Look.System);
        Assert.Contains("Balance: $40", Screen(computer));

        // One press moves the step of 50, or all there is when that is less.
        Click(computer, "Accounts");
        // Main holds only $40, so the $50 step moves all 40. The first -$50 brings them back and
        // the second finds the account empty.
        Click(computer, "+$50");
        Assert.Contains("Savings  $40", Screen(computer));
        Click(computer, "-$50");
        Click(computer, "-$50");
        Assert.Contains("Nothing to withdraw.", Screen(computer));

        Click(computer, "Statement");
        // The button names the current filter and a click moves it on. All becomes In, which shows
        // the pay but not the purchase. In becomes Out, which shows the purchase and the transfer
        // out but not the pay.
        Click(computer, "Show: All");
        var money = Screen(computer);
        Assert.Contains("Pay  +$30", money);
        Assert.DoesNotContain("Purchase", money);
        Click(computer, "Show: In");
        money = Screen(computer);
        Assert.Contains("Purchase  -$490", money);
        Assert.Contains("To Rainy day  -$40", money);
        Assert.DoesNotContain("Pay  +$30", money);

        // An account's log shows all of its lines whatever the statement's filter.
        Click(computer, "Accounts");
        Click(computer, "Log");
        var log = Screen(computer);
        Assert.Contains("From main account  +$40", log);
        Assert.Contains("To main account  -$40", log);
        Click(computer, "Back");
        // Leaving the log returns to the statement with its Out filter still set.
        Assert.Contains("[Show: Out]", Screen(computer));

        Click(computer, "Exit");
        Assert.Equal("[Ledger]  [Vmail]", Screen(computer));
    }

    [Fact]
    public void TheRetroLookPagesTheStatementAndPaysALoanEarly()
    {
        GameplayController.Instance.TakeLoan(Game.Company("Sharks"), 150, 100, 30f);
        // The nine purchases of $1 to $9 sum to the $45 spent below, and they are newer than the
        // loan, so the loan's line falls to the second page.
        for (int i = 1; i <= 9; i++) Money(-i, "purchase");
        var computer = OpenLedger(Look.Retro);

        Click(computer, "Statement");
        var page = Screen(computer);
        Assert.Contains("Purchase  -$9", page);
        Assert.DoesNotContain("Loan received", page);
        Click(computer, ">");
        page = Screen(computer);
        Assert.Contains("Loan received  +$150", page);
        Assert.DoesNotContain("Purchase  -$9", page);

        Click(computer, "Statistics");
        Assert.Contains("7 days: earned $150, spent $45", Screen(computer));

        Click(computer, "Bills");
        // The loan was taken at nine with its first repayment 30 hours on, at 39, the next day's
        // afternoon. After paying, the $50 left of the $150 is due a day later, on the third.
        Assert.Contains("Loan repayment  $100 tomorrow  [Pay]", Screen(computer));
        Click(computer, "Pay");
        var paid = Screen(computer);
        Assert.Contains("Paid $100 to Sharks.", paid);
        Assert.Contains("Loan repayment  $50 3/1/79  [Pay]", paid);
        // A notice stays for 4 seconds: eight frames of half a second, gone on the ninth.
        Loop.Run(6);
        // The click's frame, the first read, these six and this read make eight frames, so the
        // notice still shows; the next read is the ninth.
        Assert.Contains("Paid $100 to Sharks.", Screen(computer));
        Assert.DoesNotContain("Paid $100 to Sharks.", Screen(computer));

        // 500 + 150 - 45 - 100 is 505, so this leaves $45, less than the $50 due, and the refused
        // payment leaves the balance as it was.
        Money(-460, "purchase");
        Click(computer, "Pay");
        Assert.Contains("Not enough money.", Screen(computer));
        Assert.Equal(45, Bank.Balance);
    }

    [Fact]
    public void TheModernLookDrawsTheSameBankInCards()
    {
        GameplayController.Instance.TakeLoan(Game.Company("Sharks"), 150, 100, 30f);
        Bank.OpenAccount("t-rainy", "Rainy day", AccountKind.Withdrawable);
        for (int i = 1; i <= 6; i++) Money(-i, "purchase");
        var computer = OpenLedger(Look.Modern);
        Assert.Contains("LEDGER  Sam Archer  [Exit]", Screen(computer));

        Click(computer, "Statement");
        // Six purchases and the received loan make seven lines on two pages. The Out filter's six
        // lines fit on one page, so the counter goes.
        Assert.Contains("[<]  1 / 2  [>]", Screen(computer));
        Click(computer, ">");
        Assert.Contains("Loan received  +$150", Screen(computer));
        Click(computer, "In");
        var page = Screen(computer);
        Assert.Contains("Loan received  +$150", page);
        Assert.DoesNotContain("Purchase", page);
        Click(computer, "Out");
        page = Screen(computer);
        Assert.Contains("Purchase  -$6", page);
        Assert.DoesNotContain("1 / 2", page);

        // An account's history shows its money in whatever the statement's filter.
        Click(computer, "Accounts");
        // Main holds 500 + 150 - 21 = 629, so the whole $50 step moves.
        Click(computer, "+$50");
        Click(computer, "History");
        page = Screen(computer);
        Assert.Contains("Rainy day: $50", page);
        Assert.Contains("From main account  +$50", page);
        Click(computer, "Back");

        Click(computer, "Bills (1)");
        Click(computer, "Pay");
        Assert.Contains("Paid $100 to Sharks.", Screen(computer));
        Click(computer, "Statistics");
        page = Screen(computer);
        // After the $100 repayment, $121 went out in seven days, about $17.3 a day. The $479 left
        // in main lasts about 27.7 days, shown as 27; the $50 in savings counts neither as
        // spending nor as money left.
        Assert.Contains("$17 a day", page);
        Assert.Contains("lasts ~27 days", page);

        Click(computer, "Exit");
        Assert.Equal("[Ledger]  [Vmail]", Screen(computer));
    }

    [Theory]
    [InlineData(Look.System)]
    [InlineData(Look.Retro)]
    [InlineData(Look.Modern)]
    public void AnotherOnesComputerShowsOnlyTheLockedScreen(Look look)
    {
        // The clerk's desktop holds no Ledger icon, so the app is opened on it directly.
        Plugin.Cfg.Look.Value = look;
        var computer = Computer(Game.Clerk);
        computer.OpenApp(BankAppInstaller.Preset);
        var shown = Screen(computer);
        Assert.Contains("Access restricted", shown);
        Assert.DoesNotContain("$", shown);
        Assert.DoesNotContain("Statement", shown);
    }
}
