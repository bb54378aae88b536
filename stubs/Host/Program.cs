// The host example: does what the plug-in loader and the game do, and no more. It loads the
// plug-in with a config file in the working folder, runs the main menu, starts a game and then
// takes one command a line, running a few frames after each and printing what the screen shows.
using System;
using System.Linq;
using Ledger;
using Ledger.Model;
using UnityEngine;

new Plugin().Load();
// Another plug-in listening to the bank.
Bank.Posted += e => Console.WriteLine($"posted: {e.Account} {BankAmount(e.Amount)} balance {e.Balance} | {e.Category} | {e.Memo} (x{e.Count})");
Game.Boot();
Loop.Run();
Game.NewGame("Sam Archer", 500);

ComputerController computer = null;
Transform shown = null;
string line;
while ((line = Console.ReadLine()) != null)
{
    var a = line.Split(' ', StringSplitOptions.RemoveEmptyEntries);
    if (a.Length == 0 || a[0].StartsWith('#')) continue;
    Console.WriteLine("> " + line);
    string Rest(int from) => string.Join(' ', a.Skip(from));
    try
    {
        switch (a[0])
        {
            case "money": GameplayController.Instance.AddMoney(int.Parse(a[1]), true, Rest(2)); break;
            case "wait": SessionData.Instance.gameTime += float.Parse(a[1]); break;
            case "loan": GameplayController.Instance.TakeLoan(Game.Company(a[1].Replace('_', ' ')), int.Parse(a[2]), int.Parse(a[3]), float.Parse(a[4])); break;
            case "new": Game.NewGame("Sam Archer", 500); shown = null; break;
            case "save": Game.Save(a[1]); break;
            case "load": Game.Load(a[1]); break;
            case "delete": Game.Delete(a[1]); break;
            case "computer":
                if (computer != null) UnityEngine.Object.Destroy(computer.gameObject);
                computer = Game.Computer(a[1] == "me" ? Player.Instance : Game.Clerk);
                shown = computer.transform;
                break;
            case "open":
                computer?.OpenApp(computer.preset.additionalApps.First(p => p.name == a[1]));
                break;
            case "click":
                if (shown == null || !ScreenReader.Click(shown, Rest(1))) Console.WriteLine($"nothing on the screen reads '{Rest(1)}'");
                break;
            case "desk":
                var offered = DialogController.Instance.Options(Game.Clerk);
                Console.WriteLine(offered.Count == 0 ? "The clerk has nothing to offer." : "You can ask: " + string.Join(" / ", offered.Select(d => d.Text)));
                if (offered.Count == 0) break;
                Console.WriteLine("Clerk: " + DialogController.Instance.Choose(offered[0], Game.Clerk));
                shown = InterfaceController.Instance.activeWindows.LastOrDefault()?.transform ?? shown;
                break;
            case "bank": BankCall(a, Rest); break;
            default: Console.WriteLine("commands: money, wait, loan, new, save, load, delete, computer, open, click, desk, bank"); break;
        }
    }
    catch (Exception e) when (e is FormatException or IndexOutOfRangeException or System.IO.IOException)
    {
        Console.WriteLine("error: " + e.Message);
    }
    Loop.Run(4);
    var now = SessionData.Instance.gameTime;
    Console.WriteLine($"-- {SessionData.Instance.ShortDateString(now, true)} {SessionData.Instance.GameTimeToClock12String(now, false)}, money {GameplayController.Instance.money}");
    if (shown != null && shown.gameObject != null)
        foreach (var row in ScreenReader.Read(shown)) Console.WriteLine("   " + row);
}

static string BankAmount(int amount) => amount.ToString("+#;-#;0");

// The calls another plug-in makes on Bank; each prints what it returned.
static void BankCall(string[] a, Func<int, string> rest)
{
    object result = a[1] switch
    {
        "post" => Do(() => Bank.Post(int.Parse(a[2]), a[3].Replace('_', ' '), rest(4))),
        "open" => Bank.OpenAccount(a[2], a[3].Replace('_', ' '), Enum.Parse<AccountKind>(a[4], true)) is { } acc ? $"{acc.Id} '{acc.Title}' {acc.Kind} {acc.Balance}" : null,
        "deposit" => Bank.Deposit(a[2], int.Parse(a[3])),
        "withdraw" => Bank.Withdraw(a[2], int.Parse(a[3])),
        "credit" => Bank.Credit(a[2], int.Parse(a[3]), rest(4)),
        "draw" => Bank.Draw(a[2], int.Parse(a[3]), rest(4)),
        "close" => Do(() => Bank.CloseAccount(a[2], a[3] == "refund", rest(4))),
        "bill" => Do(() => Bank.RegisterBill(new HostBill(a[2], a[3].Replace('_', ' '), a[4].Replace('_', ' '), int.Parse(a[5]),
            SessionData.Instance.gameTime + float.Parse(a[6]), a.Length > 7 ? a[7] : null))),
        "unbill" => Do(() => Bank.UnregisterBill(a[2])),
        "balance" => Bank.Balance,
        "accounts" => string.Join("; ", Bank.Accounts.Select(x => $"{x.Id} '{x.Title}' {x.Kind} {x.Balance}")),
        "bills" => string.Join("; ", Bank.Bills.Select(b => $"{b.Id} {b.Payee} {b.Title} {b.AmountDue} {b.Status}")),
        "statement" => "\n" + string.Join("\n", Bank.Statement.Select(e => $"   {e.T,6:0.00} {e.Account} {BankAmount(e.Amount)} = {e.Balance} | {e.Category} | {e.Memo} x{e.Count}")),
        _ => "bank: post, open, deposit, withdraw, credit, draw, close, bill, unbill, balance, accounts, bills, statement",
    };
    Console.WriteLine($"bank {a[1]}: {result ?? "null"}");
}

static string Do(Action call)
{
    call();
    return "done";
}

/// <summary>A weekly bill of the example's own, paid from its account or the main one.</summary>
sealed class HostBill : IBill
{
    public HostBill(string id, string payee, string title, int amount, float dueAt, string accountId)
    {
        Id = id; Payee = payee; Title = title; AmountDue = amount; DueAt = dueAt; AccountId = accountId;
    }

    public string Id { get; }
    public string Payee { get; }
    public string Title { get; }
    public string AccountId { get; }
    public float DueAt { get; private set; }
    public int AmountDue { get; }

    public BillStatus Status
    {
        get
        {
            var now = SessionData.Instance.gameTime;
            return now > DueAt ? BillStatus.Overdue : DueAt - now < 24f ? BillStatus.Due : BillStatus.Upcoming;
        }
    }

    public bool Pay()
    {
        bool paid = AccountId != null ? Bank.Draw(AccountId, AmountDue, Title) : Bank.Balance >= AmountDue;
        if (AccountId == null && paid) Bank.Post(-AmountDue, Categories.Services, Title);
        if (paid) DueAt += 168f;
        return paid;
    }
}
