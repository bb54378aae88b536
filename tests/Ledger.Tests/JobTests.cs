/*
 * Checks each job of the plug-in end to end, reaching it only the way the game and the loader do:
 * the bound config, the computer presets, the save events, the clerk's dialog, the patched
 * AddMoney and the Bank calls another plug-in makes. Each test starts from the base class's new
 * game, so money starts at $500. Several tests read private state by reflection to confirm that a
 * hook is in place.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Ledger.Cruncher;
using Ledger.Model;
using SOD.Common.Helpers;
using SOD.Common.Lib;
using UnityEngine;
using Xunit;

namespace Ledger.Tests;

/// <summary>One test a job, each through the way the game and the loader reach the plug-in.</summary>
public class JobTests : Play
{
    [Fact]
    public void LoadBindsTheConfigAndInstallsTheAppTheSaveHooksTheDeskAndThePatches()
    {
        Assert.Equal(7, Plugin.Cfg.StatementFee.Value);
        // AddComponent refuses a type that was not registered, so the app's screen shows it was.
        Assert.NotNull(BankAppInstaller.Preset.appContent[0].GetComponent<BankApp>());
        // Each of the five save events is a private static delegate field on SaveGame. Its
        // invocation list must hold at least one handler declared in the plug-in's assembly.
        foreach (var name in new[] { "OnBeforeNewGame", "OnBeforeLoad", "OnAfterLoad", "OnBeforeSave", "OnBeforeDelete" })
        {
            var handlers = (Delegate)typeof(SaveGame).GetField(name, BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
            Assert.Contains(handlers.GetInvocationList(), h => h.Method.DeclaringType.Assembly == typeof(Plugin).Assembly);
        }
        var desk = Assert.Single(DialogController.Instance.Options(Game.Clerk));
        // The one option the clerk offers carries the configured fee as its cost.
        Assert.Equal(("I'd like a printed bank statement.", 7), (desk.Text, desk.Preset.cost));
        var addMoney = typeof(GameplayController).GetMethod(nameof(GameplayController.AddMoney));
        // The plug-in's Harmony id must be among the owners of a patch on AddMoney.
        Assert.Contains("melvaro.ledger", HarmonyLib.Harmony.GetPatchInfo(addMoney).Owners);
    }

    [Fact]
    public void EveryMoneyChangeIsRecordedOnTheMainAccountExceptWhileASaveLoads()
    {
        Money(-20, "purchase");
        // The context names the category and memo of a change made inside it. The label set next
        // applies to the next 'sell' change.
        using (Bank.Context("Property", "Locker")) Money(-30, "purchase");
        Bank.LabelNext("sell", "Shopping", "Old coat");
        Money(15, "sell");
        // The two address bonuses in a row merge into one $20 line with a count of 2 and the
        // balance after the second: 465 + 20 = 485.
        Money(10, "moneyforaddresses");
        Money(10, "moneyforaddresses");
        Assert.Equal(new[]
        {
            (Bank.Main, "Shopping", "Purchase", -20, 480, 1), (Bank.Main, "Property", "Locker", -30, 450, 1),
            (Bank.Main, "Shopping", "Old coat", 15, 465, 1), (Bank.Main, "Information Bonuses", "New addresses", 20, 485, 2),
        }, Bank.Statement.Select(e => (e.Account, e.Category, e.Memo, e.Amount, e.Balance, e.Count)));

        Game.Save("recording");
        bool recorded = true;
        // This handler is subscribed after the plug-in's own, so it runs once the plug-in has
        // begun the load, and its $99 change should find recording off. The flag starts true, so a
        // handler that never ran fails the test.
        EventHandler<SaveGameArgs> midLoad = (_, _) =>
        {
            Money(99, "purchase");
            recorded = Bank.Statement.Any(e => e.Amount == 99);
        };
        SaveGame.OnBeforeLoad += midLoad;
        // The finally unsubscribes, so a failing load leaves no handler behind for the later
        // tests, which share the process.
        try { Game.Load("recording"); }
        finally { SaveGame.OnBeforeLoad -= midLoad; }
        Assert.False(recorded);
    }

    [Fact]
    public void TheBankPostsChargesInItsCallersWordsAndAFailingListenerCannotStopThem()
    {
        var heard = new List<Entry>();
        Action<Entry> broken = _ => throw new InvalidOperationException("a listener that fails");
        Action<Entry> listen = heard.Add;
        Bank.Posted += listen;
        // The failing listener is added after the recording one, so the test shows that its throw
        // neither undoes a charge nor stops the later posts.
        Bank.Posted += broken;
        try
        {
            // A memo passed to Post keeps its '|' whole; only a reason's 'ledger:' prefix is split
            // there.
            Bank.Post(-3, "Fines", "Parking | zone B");
            using (Bank.Context("Property", "Flat"))
            {
                var inner = Bank.Context("Services", "Cleaning");
                Money(-10, "purchase");
                // Disposing the inner context twice pops it only once. The -20 still takes the
                // outer Property/Flat, and after the using block the -4 falls back to the reason's
                // own category.
                inner.Dispose();
                inner.Dispose();
                Money(-20, "purchase");
            }
            Money(-4, "purchase");
        }
        finally
        {
            Bank.Posted -= broken;
            Bank.Posted -= listen;
        }

        // 500 - 3 - 10 - 20 - 4 = 463.
        Assert.Equal(463, Bank.Balance);
        Assert.Equal(new[]
        {
            ("Fines", "Parking | zone B", -3, 497), ("Services", "Cleaning", -10, 487),
            ("Property", "Flat", -20, 467), ("Shopping", "Purchase", -4, 463),
        }, Bank.Statement.Select(e => (e.Category, e.Memo, e.Amount, e.Balance)));
        // Every entry reached the recording listener, in order, in spite of the listener that
        // threw.
        Assert.Equal(Bank.Statement, heard);
    }

    [Fact]
    public void AccountsHoldMoneyBesideTheMainBalanceAndRecordEveryMove()
    {
        var rainy = Bank.OpenAccount("t-rainy", "Savings", AccountKind.Withdrawable);
        Bank.OpenAccount("t-locker", "Locker", AccountKind.Locked);
        Assert.True(Bank.Deposit("t-rainy", 100));
        // Credit posts only to the account; no main-account line goes with it.
        Assert.True(Bank.Credit("t-locker", 40, "Stake"));
        // Opening an id that exists returns the same account with the new title but keeps its kind
        // and balance.
        Assert.Same(rainy, Bank.OpenAccount("t-rainy", "Rainy day", AccountKind.Locked));
        Assert.Equal(("Rainy day", AccountKind.Withdrawable, 100), (rainy.Title, rainy.Kind, rainy.Balance));
        Assert.True(Bank.Withdraw("t-rainy", 30));
        // A locked account refuses Withdraw back to main, while Draw still takes from it.
        Assert.False(Bank.Withdraw("t-locker", 10));
        Assert.True(Bank.Draw("t-locker", 15, "Rent"));
        // With a refund, the $70 left goes back to main: 500 - 100 + 30 + 70 = 500.
        Bank.CloseAccount("t-rainy", true, "Closed");

        Assert.Null(Bank.GetAccount("t-rainy"));
        Assert.Equal(new[] { ("t-locker", 25) }, Bank.Accounts.Select(a => (a.Id, a.Balance)));
        Assert.Equal(500, Bank.Balance);
        Assert.Equal(new[]
        {
            (Bank.Main, -100, "Transfers", "To Savings"), ("t-rainy", 100, "Transfers", "From main account"),
            ("t-locker", 40, "Locker", "Stake"), ("t-rainy", -30, "Transfers", "To main account"),
            (Bank.Main, 30, "Transfers", "From Rainy day"), ("t-locker", -15, "Locker", "Rent"),
            ("t-rainy", -70, "Rainy day", "Closed"), (Bank.Main, 70, "Transfers", "Refund from Rainy day"),
        }, Bank.Statement.Select(e => (e.Account, e.Amount, e.Category, e.Memo)));
    }

    /// <summary>
    /// A bill with fixed values. Only its id and due time vary, which is all the ordering test
    /// below needs.
    /// </summary>
    private sealed record Rent(string Id, float DueAt) : IBill
    {
        public string Payee => "Landlord";
        public string Title => "Rent";
        public string AccountId => null;
        public int AmountDue => 60;
        public BillStatus Status => BillStatus.Upcoming;
        public bool Pay() => true;
    }

    [Fact]
    public void BillsAreListedSoonestFirstWithTheGamesLoansBesideThem()
    {
        Bank.RegisterBill(new Rent("t.rent", 80f));
        Bank.RegisterBill(new Rent("t.fee", 20f));
        Bank.RegisterBill(new Rent("t.gym", 10f));
        Bank.UnregisterBill("t.gym");
        // Bills come sorted by due time, 20 before 80, and the unregistered id is gone.
        Assert.Equal(new[] { "t.fee", "t.rent" }, Bank.Bills.Select(b => b.Id));

        GameplayController.Instance.TakeLoan(Game.Company("Sharks"), 300, 100, 30f);
        // AllBills puts the game's loan between them at its due time of 39, while Bills still
        // holds only the two registered.
        Assert.Equal(new[] { "t.fee", "vanilla.loan.2", "t.rent" }, Bank.AllBills.Select(b => b.Id));
        Assert.Equal(2, Bank.Bills.Count());
        var loan = Bank.AllBills.ElementAt(1);
        // The loan was taken at nine with its first repayment 30 hours on: 9 + 30 = 39.
        Assert.Equal(("Sharks", 100, 39f, BillStatus.Upcoming), (loan.Payee, loan.AmountDue, loan.DueAt, loan.Status));
        Hours(31f);
        // 31 hours on, the clock reads 40, past the due time.
        Assert.Equal(BillStatus.Overdue, loan.Status);

        Assert.True(loan.Pay());
        // Paying takes $100 from 800 and moves the due time a day, to 63. That is 23 hours ahead,
        // so the status is Due.
        Assert.Equal((700, 63f, BillStatus.Due), (Bank.Balance, loan.DueAt, loan.Status));
        Assert.Equal(("Loans", "Loan repayment", -100), (Main[^1].Category, Main[^1].Memo, Main[^1].Amount));
    }

    [Fact]
    public void SavesKeepTheLedgerBesideEachSaveFoldedAndLoadsReadItBack()
    {
        Money(-20, "purchase");
        Money(-30, "purchase");
        // Twenty days on, the first two purchases are old enough that the save holds them as one
        // -$50 line with a count of 2.
        Hours(20 * 24f);
        Money(-5, "purchase");
        Game.Save("saves");
        var file = Path.Combine(Game.SavesFolder, "saves.data", "ledger.json");
        Assert.True(File.Exists(file));

        // This change after the save is gone once the save loads again: 500 - 50 - 5 = 445.
        Money(100, "salary");
        Game.Load("saves");
        Assert.Equal(new[] { (-50, 2), (-5, 1) }, Bank.Statement.Select(e => (e.Amount, e.Count)));
        Assert.Equal(445, Bank.Balance);

        // A new game starts an empty statement, and deleting the save removes the ledger file
        // beside it.
        Game.NewGame("Sam Archer", 500);
        Assert.Empty(Bank.Statement);
        Game.Delete("saves");
        Assert.False(File.Exists(file));
    }

    [Fact]
    public void TheMainMenuAddsTheAppToTheCrunchersAndOnlyThePlayerSeesIt()
    {
        // Made keeps the menu object until the test ends; one frame runs before the presets are
        // checked.
        Made(new GameObject("MainMenu").AddComponent<MainMenuController>());
        Loop.Run();
        var presets = Toolbox.Instance.objectPresetDictionary;
        // The app comes first on the cruncher and last on the laptop.
        Assert.Equal(new[] { "Ledger", "Login", "VMail" }, presets["ComputerCruncher"].additionalApps.Select(a => a.name));
        Assert.Equal(new[] { "VMail", "Ledger" }, presets["CruncherLaptop"].additionalApps.Select(a => a.name));
        var mail = presets["CruncherLaptop"].additionalApps[0];
        var app = BankAppInstaller.Preset;
        Assert.NotEqual(mail.desktopIcon, app.desktopIcon);
        // The app's screen holds an object named 'VmaiList' but no VMailApp component, and its
        // icon differs from the mail icon.
        Assert.Null(app.appContent[0].GetComponent<VMailApp>());
        Assert.NotNull(app.appContent[0].transform.Find("VmaiList"));

        Assert.Equal("[Ledger]  [Vmail]", Screen(Computer(Player.Instance)));
        var theirs = Computer(Game.Clerk);
        // The player's desktop shows both icons and the clerk's only Vmail. With its one icon
        // spawned, the clerk's desktop puts it at x 90.
        Assert.Equal("[Vmail]", Screen(theirs));
        var icon = Assert.Single(theirs.currentApp.GetComponent<DesktopApp>().spawnedIcons);
        Assert.Equal(90f, icon.rect.anchoredPosition.x);
    }

    [Fact]
    public void TheDeskPrintsTheKeptMainAccountLinesWithItsFeeLast()
    {
        Bank.OpenAccount("t-jar", "Jar", AccountKind.Locked);
        // The $5 tip goes to another account, so the printout, which holds only main-account
        // lines, leaves it out.
        Bank.Credit("t-jar", 5, "Tip");
        // Fourteen purchases of $1 to $14 leave 500 - 105 = 395.
        for (int i = 1; i <= 14; i++) Money(-i, "purchase");
        var desk = Assert.Single(DialogController.Instance.Options(Game.Clerk));
        Assert.Equal("Here you are. The printing fee is on the statement.", DialogController.Instance.Choose(desk, Game.Clerk));

        var window = Made(InterfaceController.Instance.activeWindows[^1]);
        var lines = Screen(window).Split('\n');
        Assert.Equal("Bank statement", lines[0]);
        Assert.Equal("Sam Archer, 1/1/79", lines[1]);
        // Only the last twelve main lines are printed, purchases 3 to 14; after the third, 500 - 1
        // - 2 - 3 = 494.
        Assert.Equal("1/1 Purchase  -$3  $494", lines[2]);
        Assert.Equal("1/1 Purchase  -$14  $395", lines[^2]);
        Assert.Equal("1/1 Bank statement  -$7  $388", lines[^1]);
        // Two header lines, twelve kept lines and the fee line, which leaves 395 - 7 = 388.
        Assert.Equal(2 + 12 + 1, lines.Length);
        Assert.Equal(("Services", "Bank statement", -7, 388), (Main[^1].Category, Main[^1].Memo, Main[^1].Amount, Main[^1].Balance));

        // 388 - 381 leaves exactly the $7 fee, so the option is still offered. One dollar less and
        // it goes, and a passer-by never offers it.
        Money(-381, "purchase");
        Assert.Single(DialogController.Instance.Options(Game.Clerk));
        Money(-1, "purchase");
        Assert.Empty(DialogController.Instance.Options(Game.Clerk));
        Assert.Empty(DialogController.Instance.Options(Made(new GameObject("Passer-by").AddComponent<Citizen>())));
    }
}
