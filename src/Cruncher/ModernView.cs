/*
 * Builds the banking screen once under the app's transform and then redraws it from the bank,
 * journal and app state on every render. Build hides the app's existing children, adds a top bar
 * with a title, a right-hand status label and an exit button, and keeps the navigation column and
 * content area for later. Render clears both areas and fills them again, so it must come after
 * Build. Before Build it draws nothing. Each paged screen calls Paging to store the page count and
 * clamp the app's page before it skips rows, and Pager's buttons call the app to turn pages.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Ledger.Model;
using TMPro;
using UnityEngine;
using Account = Ledger.Model.Account;

namespace Ledger.Cruncher;

// The cruncher look: one navigation column at the left and five screens of rows beside it.
internal sealed class ModernView : IView
{
    /// <summary>
    /// Rows per page for the paged screens. StatementLines also counts the day header rows. The
    /// account overview shows one fewer bill and account row than BillRows and AccountRows.
    /// MaxCategories caps the spending categories listed.
    /// </summary>
    const int StatementLines = 7, BillRows = 3, AccountRows = 3, MaxCategories = 4;
    /// <summary>
    /// Text sizes passed to labels for body text, secondary text and navigation items.
    /// </summary>
    const float Text = .044f, Small = .038f, Nav = .05f;

    readonly BankApp _app;
    /// <summary>
    /// Set by Build and reused by every Render, which draws nothing while any of them is still
    /// null.
    /// </summary>
    RectTransform _nav, _content;
    /// <summary>
    /// The top bar's right-hand label, rewritten on each Render with a notice, a summary or
    /// nothing.
    /// </summary>
    TextMeshProUGUI _right;

    public ModernView(BankApp app) => _app = app;

    public void Build(RectTransform root)
    {
        Transform parent = _app.transform;
        // Children are hidden before the LedgerUI panel is created, so the new panel itself stays
        // active.
        for (int i = 0; i < parent.childCount; i++) parent.GetChild(i).gameObject.SetActive(false);

        RectTransform screen = Ui.Panel(_app.transform, "LedgerUI", ModernUi.Screen, 0f, 0f, 1f, 1f);

        // The top bar takes the top 13% of the screen, and the nav column and content area start
        // just below it.
        RectTransform top = Ui.Panel(screen, "Top", ModernUi.TopBar, 0f, .87f, 1f, 1f);
        ModernUi.Label(top, "LEDGER", .07f, ModernUi.TopText, .025f, 0f, .4f, 1f, TextAlignmentOptions.MidlineLeft, true);
        _right = ModernUi.Label(top, "", Small, ModernUi.TopText, .38f, 0f, .78f, 1f, TextAlignmentOptions.MidlineRight, false);
        RectTransform exit = Ui.Panel(top, "Exit", ModernUi.Card, .8f, .1f, .99f, .95f);
        ModernUi.Label(exit, "Exit", .06f, ModernUi.Ink, 0f, 0f, 1f, 1f, TextAlignmentOptions.Center, false);
        Ui.Clickable(exit, _app.Exit);

        _nav = Ui.Panel(screen, "Nav", ModernUi.Nav, 0f, 0f, .26f, .87f);
        _content = Ui.Rect(screen, "Content", .28f, .025f, .985f, .85f);
    }

    public void Render()
    {
        // Guards against Render being called before Build has created the areas.
        if (_nav == null || _content == null || _right == null) return;
        // Both areas are rebuilt from scratch on each call, so nothing from the previous screen
        // survives.
        Ui.Clear(_nav);
        Ui.Clear(_content);

        // When the app reports the ledger is not the player's own, only a locked card is shown and
        // the nav column stays empty.
        if (!_app.Mine)
        {
            _right.text = "";
            RectTransform box = ModernUi.CardPanel(_content, "Locked", .05f, .35f, .95f, .7f);
            ModernUi.Label(box, "Access restricted", .055f, ModernUi.Ink, .06f, .5f, .94f, .9f, TextAlignmentOptions.MidlineLeft, true);
            ModernUi.Label(box, "Log in under your own name.", Text, ModernUi.Muted, .06f, .1f, .94f, .5f, TextAlignmentOptions.MidlineLeft, false);
            return;
        }

        // A pending notice takes the right-hand label in place of the usual summary from TopRight.
        _right.text = _app.Notice.Length > 0 ? "<color=#FAC775>" + _app.Notice + "</color>" : TopRight();

        // Counts every bill that is not Paid, so two unpaid bills label the tab "Bills (2)".
        int unpaid = Bank.AllBills.Count(b => b.Status != BillStatus.Paid);
        // Array order sets each tab's position in the nav column through its index.
        BankApp.Tab[] tabs = { BankApp.Tab.Account, BankApp.Tab.Statement, BankApp.Tab.Statistics, BankApp.Tab.Bills, BankApp.Tab.Accounts };
        for (int i = 0; i < tabs.Length; i++)
        {
            BankApp.Tab tab = tabs[i];
            string label = tab == BankApp.Tab.Bills && unpaid > 0 ? $"Bills ({unpaid})" : tab.ToString();
            // The tab is a local inside the loop body, so each lambda opens its own tab rather
            // than the last one.
            NavItem(label, i, tab == _app.Current, () => _app.Open(tab));
        }

        switch (_app.Current)
        {
            case BankApp.Tab.Statement:  Statement(_content); break;
            case BankApp.Tab.Statistics: Statistics(_content); break;
            case BankApp.Tab.Bills:      BillsScreen(_content); break;
            case BankApp.Tab.Accounts:   AccountsScreen(_content); break;
            // Covers the Account tab and any other value of Current.
            default:                     AccountScreen(_content); break;
        }
    }

    string TopRight()
    {
        float now = SessionData.Instance.gameTime;
        // Keeps the last 168 units of game time (seven of the 24-unit days used in Balances) on
        // the main account, leaving out entries BankApp.Internal flags.
        List<Entry> week = Journal.Entries.Where(e => e.Account == "main" && e.T >= now - 168 && !BankApp.Internal(e)).ToList();
        int moneyIn = week.Where(e => e.Amount > 0).Sum(e => e.Amount);
        // Negated so that money out is shown as a positive figure.
        int moneyOut = -week.Where(e => e.Amount < 0).Sum(e => e.Amount);
        // A Statement with an open account history falls through to the balance text, since the
        // weekly totals cover only the main account.
        return _app.Current switch
        {
            BankApp.Tab.Statement when _app.History == null => "week: +" + BankApp.Money(moneyIn) + " -" + BankApp.Money(moneyOut),
            BankApp.Tab.Statistics => "week: +" + BankApp.Money(moneyIn) + " -" + BankApp.Money(moneyOut),
            BankApp.Tab.Account => BankApp.Holder(),
            _ => "Balance " + BankApp.Money(Bank.Balance),
        };
    }

    void NavItem(string name, int index, bool on, Action click)
    {
        // Items step down by .13 from .98, so the first spans .85 to .98 and the fifth .33 to .46.
        float top = .98f - index * .13f;
        RectTransform item = Ui.Panel(_nav, "NavItem", on ? ModernUi.Screen : ModernUi.Nav, 0f, top - .13f, 1f, top);
        // The active item gets the screen colour, a narrow accent stripe along its left edge and
        // bold text.
        if (on) Ui.Panel(item, "Stripe", ModernUi.Accent, 0f, 0f, .05f, 1f);
        ModernUi.Label(item, name, Nav, on ? ModernUi.NavOnText : ModernUi.NavText, .11f, 0f, .98f, 1f, TextAlignmentOptions.MidlineLeft, on);
        Ui.Clickable(item, click);
    }

    void AccountScreen(RectTransform c)
    {
        // Midnight is now minus decimalClock, and entries at or after it count toward the Today
        // figure.
        float now = SessionData.Instance.gameTime, midnight = now - SessionData.Instance.decimalClock;

        RectTransform balance = ModernUi.CardPanel(c, "Balance", 0f, .71f, 1f, 1f);
        ModernUi.Label(balance, "Current account", Small, ModernUi.Muted, .04f, .62f, .6f, .94f, TextAlignmentOptions.MidlineLeft, false);
        ModernUi.Label(balance, BankApp.Money(Bank.Balance), .11f, Bank.Balance >= 0 ? ModernUi.Ink : ModernUi.Out,
            .04f, .04f, .68f, .66f, TextAlignmentOptions.MidlineLeft, true);

        // Net amount of today's main-account entries, internal ones excluded.
        int day = Journal.Entries.Where(e => e.Account == "main" && e.T >= midnight && !BankApp.Internal(e)).Sum(e => e.Amount);
        ModernUi.Label(balance, "Today", Small, ModernUi.Muted, .6f, .62f, .96f, .94f, TextAlignmentOptions.MidlineRight, false);
        ModernUi.Label(balance, BankApp.Signed(day), .055f, day >= 0 ? ModernUi.In : ModernUi.Out, .6f, .12f, .96f, .6f, TextAlignmentOptions.MidlineRight, false);

        // Only the first two unpaid bills, in AllBills order, fit on this overview.
        List<IBill> bills = Bank.AllBills.Where(b => b.Status != BillStatus.Paid).Take(BillRows - 1).ToList();
        RectTransform due = ModernUi.CardPanel(c, "Upcoming", 0f, .38f, 1f, .68f);
        if (bills.Count == 0) ModernUi.Label(due, "Nothing due.", Text, ModernUi.Muted, .04f, 0f, .96f, 1f, TextAlignmentOptions.MidlineLeft, false);
        for (int i = 0; i < bills.Count; i++)
        {
            (float bottom, float top) = ModernUi.RowY(i, BillRows - 1, .95f, .05f);
            BillRow(Ui.Rect(due, "Bill", .03f, bottom, .97f, top), bills[i], now);
        }

        // The first two accounts by title, with the full list on the Accounts screen.
        List<Account> accounts = Bank.Accounts.OrderBy(a => a.Title).Take(AccountRows - 1).ToList();
        // With accounts present, the Recent card starts at .51 beside the accounts card, which
        // ends at .49. Otherwise it takes the full width.
        float sideEnd = accounts.Count > 0 ? .51f : 0f;
        if (accounts.Count > 0)
        {
            RectTransform side = ModernUi.CardPanel(c, "Accounts", 0f, 0f, .49f, .35f);
            for (int i = 0; i < accounts.Count; i++)
            {
                (float bottom, float top) = ModernUi.RowY(i, AccountRows - 1, .94f, .06f);
                RectTransform row = Ui.Rect(side, "Account", .05f, bottom, .95f, top);
                Account account = accounts[i];
                ModernUi.Label(row, account.Title + "\n<color=#5F5E5A>" + BankApp.Money(account.Balance) + "</color>",
                    Small, ModernUi.Ink, 0f, 0f, .66f, 1f, TextAlignmentOptions.MidlineLeft, false);
                // The account local is captured per iteration, so each button deposits into its
                // own account.
                ModernUi.ButtonAt(row, "+" + BankApp.Money(BankApp.Step), () => _app.Deposit(account.Id),
                    .68f, .15f, 1f, .85f, false, Small);
            }
        }

        // What just happened, which the balance does not say on its own
        RectTransform recent = ModernUi.CardPanel(c, "Recent", sideEnd, 0f, 1f, .35f);
        // Reverse then Take(3) keeps the last three main-account entries in journal order, last
        // one first. Unlike the Today figure, internal entries are included.
        List<Entry> shown = Journal.Entries.Where(e => e.Account == "main").Reverse().Take(3).ToList();
        if (shown.Count == 0) ModernUi.Label(recent, "No transactions yet.", Text, ModernUi.Muted, .05f, 0f, .95f, 1f, TextAlignmentOptions.MidlineLeft, false);
        for (int i = 0; i < shown.Count; i++)
        {
            (float bottom, float top) = ModernUi.RowY(i, 3, .94f, .06f);
            RectTransform row = Ui.Rect(recent, "Recent", .04f, bottom, .96f, top);
            ModernUi.Label(row, BankApp.Memo(shown[i]), Small, ModernUi.Ink, 0f, 0f, .66f, 1f, TextAlignmentOptions.MidlineLeft, false);
            ModernUi.Label(row, BankApp.Signed(shown[i].Amount), Small, shown[i].Amount >= 0 ? ModernUi.In : ModernUi.Out,
                .6f, 0f, 1f, 1f, TextAlignmentOptions.MidlineRight, false);
        }
    }

    /// <summary>
    /// Draws one bill line: title, a status pill, the amount due and a highlighted Pay button.
    /// </summary>
    void BillRow(RectTransform row, IBill bill, float now)
    {
        ModernUi.Label(row, bill.Title, Text, ModernUi.Ink, 0f, 0f, .42f, 1f, TextAlignmentOptions.MidlineLeft, false);
        (Color bg, Color fg, string detail) = bill.Status switch
        {
            BillStatus.Due => (ModernUi.WarnBg, ModernUi.WarnText, BankApp.Day(bill.DueAt, now)),
            BillStatus.Overdue => (ModernUi.DangerBg, ModernUi.DangerText, "overdue"),
            _ => (ModernUi.Zebra, ModernUi.Muted, BankApp.Day(bill.DueAt, now)),
        };
        // Due bills get warning colours and a day text, Overdue bills danger colours and the word
        // "overdue", and any other status muted colours with the day text.
        ModernUi.Pill(row, detail, bg, fg, .42f, .15f, .62f, .85f);
        ModernUi.Label(row, BankApp.Money(bill.AmountDue), Text, ModernUi.Ink, .62f, 0f, .77f, 1f, TextAlignmentOptions.MidlineRight, false);
        ModernUi.ButtonAt(row, "Pay", () => _app.Pay(bill), .79f, .1f, 1f, .9f, true, .042f);
    }

    void Statement(RectTransform c)
    {
        // History holds an account id while an account's history is open. When the lookup fails,
        // the next line drops back to the main statement.
        Account? account = _app.History != null ? Bank.GetAccount(_app.History) : null;
        if (_app.History != null && account == null) _app.History = null;                  // that account is gone now
        // Falls back to the main account's entries when no history is open.
        string id = account?.Id ?? "main";

        RectTransform filters = Ui.Rect(c, "Filters", 0f, .88f, 1f, 1f);
        // Filter buttons appear only on the main statement. An account's history shows its title,
        // its balance and a Back button instead.
        if (account == null)
        {
            BankApp.Filter[] choices = { BankApp.Filter.All, BankApp.Filter.In, BankApp.Filter.Out };
            for (int i = 0; i < choices.Length; i++)
            {
                BankApp.Filter filter = choices[i];
                // Buttons sit .17 apart with width .15, so All spans 0 to .15, In .17 to .32 and
                // Out .34 to .49. The one matching the current filter is highlighted.
                ModernUi.ButtonAt(filters, filter.ToString(), () => _app.SetFilter(filter), i * .17f, .08f, i * .17f + .15f, .92f, filter == _app.Show, Small);
            }
        }
        else
        {
            ModernUi.Label(filters, account.Title + ": " + BankApp.Money(account.Balance), Text, ModernUi.Ink, 0f, 0f, .62f, 1f, TextAlignmentOptions.MidlineLeft, true);
            ModernUi.ButtonAt(filters, "Back", _app.CloseHistory, .76f, .08f, 1f, .92f, false, Small);
        }
        // Copied into a local for the filtering lambda below. In keeps amounts above zero, Out
        // below zero, and zero amounts appear only under All or in an account's history.
        BankApp.Filter show = _app.Show;

        // Lines and the days they fall on interleaved — a page may end part way through a day
        List<Entry> lines = Journal.Entries.Where(e => e.Account == id)
            .Where(e => account != null || show == BankApp.Filter.All || (show == BankApp.Filter.In ? e.Amount > 0 : e.Amount < 0)).Reverse().ToList();
        // Each row is either a day header, with the entry null, or an entry, with the day null.
        List<(string? day, Entry? entry)> rows = new();
        string? day = null;
        foreach (Entry e in lines)
        {
            string d = BankApp.LongDay(e.T);
            // A header is inserted whenever the day changes. Three entries on one day and five on
            // the next give 10 rows, so page one holds both headers and five entries, and page two
            // holds the last three entries with no header.
            if (d != day) { rows.Add((d, null)); day = d; }
            rows.Add((null, e));
        }
        // Paging runs before Skip, so the page used below is already clamped to the range.
        int pages = Paging(rows.Count, StatementLines);

        RectTransform card = ModernUi.CardPanel(c, "Statement", 0f, .12f, 1f, .86f);
        if (rows.Count == 0) ModernUi.Label(card, "No transactions yet.", Text, ModernUi.Muted, .03f, .82f, .97f, .97f, TextAlignmentOptions.MidlineLeft, false);
        int n = 0;
        foreach ((string? label, Entry? e) in rows.Skip(_app.Page * StatementLines).Take(StatementLines))
        {
            (float bottom, float top) = ModernUi.RowY(n++, StatementLines, .98f, .02f);
            if (label != null)
            {
                ModernUi.Label(card, label, Small, ModernUi.Muted, .03f, bottom, .97f, top, TextAlignmentOptions.MidlineLeft, true);
                continue;
            }
            // A row with neither a header nor an entry is skipped.
            if (e == null) continue;
            // Stripes follow the slot on the page, and headers take slots too, so they alternate
            // by position rather than by entry.
            RectTransform row = Ui.Panel(card, "Line", (n - 1) % 2 == 0 ? ModernUi.Card : ModernUi.Zebra, 0f, bottom, 1f, top);
            ModernUi.Label(row, BankApp.Clock(e.T) + " " + BankApp.Memo(e), Small, ModernUi.Ink, .03f, 0f, .6f, 1f, TextAlignmentOptions.MidlineLeft, false);
            ModernUi.Label(row, BankApp.Signed(e.Amount), Small, e.Amount >= 0 ? ModernUi.In : ModernUi.Out, .58f, 0f, .79f, 1f, TextAlignmentOptions.MidlineRight, false);
            // The entry's stored balance, shown as the running balance after that line.
            ModernUi.Label(row, BankApp.Money(e.Balance), Small, ModernUi.Muted, .79f, 0f, .97f, 1f, TextAlignmentOptions.MidlineRight, false);
        }
        Pager(c, pages);
    }

    void BillsScreen(RectTransform c)
    {
        float now = SessionData.Instance.gameTime;
        // Every unpaid bill, three to a page, each with its payee above and its source below.
        List<IBill> bills = Bank.AllBills.Where(b => b.Status != BillStatus.Paid).ToList();
        int pages = Paging(bills.Count, BillRows);

        RectTransform card = ModernUi.CardPanel(c, "Bills", 0f, .12f, 1f, 1f);
        if (bills.Count == 0) ModernUi.Label(card, "Nothing due.", Text, ModernUi.Muted, .04f, .84f, .96f, .96f, TextAlignmentOptions.MidlineLeft, false);
        int n = 0;
        foreach (IBill bill in bills.Skip(_app.Page * BillRows).Take(BillRows))
        {
            (float bottom, float top) = ModernUi.RowY(n++, BillRows, .96f, .04f);
            RectTransform row = Ui.Rect(card, "Bill", .03f, bottom, .97f, top);
            ModernUi.Label(row, bill.Payee, Small, ModernUi.Muted, 0f, .62f, 1f, .95f, TextAlignmentOptions.MidlineLeft, false);
            BillRow(Ui.Rect(row, "Main", 0f, .28f, 1f, .64f), bill, now);
            // Shows the paying account and its balance when the bill names one that still exists.
            // Otherwise it shows the due date and time.
            Account? from = bill.AccountId != null ? Bank.GetAccount(bill.AccountId) : null;
            ModernUi.Label(row, from != null ? "from " + from.Title + ": " + BankApp.Money(from.Balance) : "due " + BankApp.Date(bill.DueAt) + " " + BankApp.Clock(bill.DueAt),
                Small, ModernUi.Muted, 0f, 0f, 1f, .3f, TextAlignmentOptions.MidlineLeft, false);
        }
        Pager(c, pages);
    }

    void AccountsScreen(RectTransform c)
    {
        List<Account> all = Bank.Accounts.OrderBy(a => a.Title).ToList();
        int pages = Paging(all.Count, AccountRows);

        RectTransform card = ModernUi.CardPanel(c, "Accounts", 0f, .12f, 1f, 1f);
        // With no accounts the message shows, the loop draws nothing and Paging still reports one
        // page.
        if (all.Count == 0)
        {
            ModernUi.Label(card, "No bill accounts yet.", Text, ModernUi.Ink, .04f, .82f, .96f, .95f, TextAlignmentOptions.MidlineLeft, true);
            ModernUi.Label(card, "Mods that bill you open them.", Small, ModernUi.Muted, .04f, .70f, .96f, .82f, TextAlignmentOptions.MidlineLeft, false);
        }
        int n = 0;
        foreach (Account account in all.Skip(_app.Page * AccountRows).Take(AccountRows))
        {
            (float bottom, float top) = ModernUi.RowY(n++, AccountRows, .96f, .04f);
            RectTransform row = Ui.Rect(card, "Account", .03f, bottom, .97f, top);
            ModernUi.Label(row, account.Title, Text, ModernUi.Ink, 0f, .55f, .65f, 1f, TextAlignmentOptions.MidlineLeft, true);
            ModernUi.Label(row, BankApp.Money(account.Balance), Text, ModernUi.Ink, .6f, .55f, 1f, 1f, TextAlignmentOptions.MidlineRight, false);
            // A Locked account is labelled prepaid; every other kind savings.
            ModernUi.Label(row, account.Kind == AccountKind.Locked ? "prepaid" : "savings", Small, ModernUi.Muted, 0f, .05f, .3f, .5f, TextAlignmentOptions.MidlineLeft, false);
            // Each button advances left by .24. Deposit spans .3 to .52, Withdraw .54 to .76 for
            // Withdrawable accounts only, and History fills from the next left edge to 1.
            float left = .3f;
            ModernUi.ButtonAt(row, "+" + BankApp.Money(BankApp.Step), () => _app.Deposit(account.Id), left, .06f, left + .22f, .48f, true, Small); left += .24f;
            if (account.Kind == AccountKind.Withdrawable)
            {
                ModernUi.ButtonAt(row, "-" + BankApp.Money(BankApp.Step), () => _app.Withdraw(account.Id), left, .06f, left + .22f, .48f, false, Small); left += .24f;
            }
            ModernUi.ButtonAt(row, "History", () => _app.OpenHistory(account.Id), left, .06f, 1f, .48f, false, Small);
        }
        Pager(c, pages);
    }

    static void Statistics(RectTransform c)
    {
        float now = SessionData.Instance.gameTime;
        // Balances needs every main-account entry, while the spending figures use only the last
        // week of non-internal ones.
        List<Entry> main = Journal.Entries.Where(e => e.Account == "main").ToList();
        List<Entry> week = main.Where(e => e.T >= now - 168 && !BankApp.Internal(e)).ToList();
        // Total spent this week as a positive number, passed on for the daily rate in Standing.
        int spentWeek = -week.Where(e => e.Amount < 0).Sum(e => e.Amount);

        Spending(ModernUi.CardPanel(c, "Spent", 0f, .27f, .49f, 1f), week);
        Balances(ModernUi.CardPanel(c, "Balance", .51f, .27f, 1f, 1f), main, now);
        Standing(ModernUi.CardPanel(c, "Standing", 0f, 0f, 1f, .24f), spentWeek);
    }

    static void Spending(RectTransform card, List<Entry> week)
    {
        ModernUi.Label(card, "Spent, 7 days", .035f, ModernUi.Muted, .06f, .86f, .94f, .97f, TextAlignmentOptions.MidlineLeft, false);
        List<(string category, int amount)> rows = week.Where(e => e.Amount < 0).GroupBy(e => e.Category)
            .Select(g => (g.Key, -g.Sum(e => e.Amount))).OrderByDescending(g => g.Item2).Take(MaxCategories).ToList();
        // With no outgoing entries in the week, no bars are drawn.
        if (rows.Count == 0) { ModernUi.Label(card, "Nothing yet.", .04f, ModernUi.Muted, .06f, .6f, .94f, .8f, TextAlignmentOptions.MidlineLeft, false); return; }
        // Bars are scaled against the largest category. Amounts of 200 and 50 give widths .88 and
        // .22, and any bar is at least .03 wide.
        int most = rows.Max(g => g.Item2);
        for (int i = 0; i < rows.Count; i++)
        {
            (float bottom, float top) = ModernUi.RowY(i, MaxCategories, .84f, .03f);
            // Labels take the upper half of each row slot and the bar sits in the lower half.
            float middle = (bottom + top) / 2f;
            ModernUi.Label(card, rows[i].category, .035f, ModernUi.Ink, .06f, middle, .62f, top, TextAlignmentOptions.MidlineLeft, false);
            ModernUi.Label(card, BankApp.Money(rows[i].amount), .035f, ModernUi.Ink, .55f, middle, .94f, top, TextAlignmentOptions.MidlineRight, false);
            float width = Math.Max(.03f, .88f * rows[i].amount / most);
            Ui.Panel(card, "Bar", ModernUi.Spend, .06f, bottom + (middle - bottom) * .2f, .06f + width, middle - (middle - bottom) * .1f);
        }
    }

    static void Balances(RectTransform card, List<Entry> main, float now)
    {
        ModernUi.Label(card, "Balance, 14 days", .035f, ModernUi.Muted, .06f, .86f, .94f, .97f, TextAlignmentOptions.MidlineLeft, false);
        const int columns = 14;
        float midnight = now - SessionData.Instance.decimalClock;
        // Fourteen daily values, oldest first, with today last.
        List<int?> balances = new();
        for (int i = columns - 1; i >= 0; i--)
        {
            // For i = 0, end is midnight plus 24, the end of today. For i = 1 it is midnight, the
            // end of yesterday. For i = 13 it is the end of the day 12 days before today.
            float end = midnight - (i - 1) * 24;
            // Takes the balance of the last entry before end in the list's order, or null when
            // none comes before it.
            balances.Add(main.LastOrDefault(e => e.T < end)?.Balance);
        }
        // With no entry before any of the cutoffs, the chart is replaced by a message.
        if (balances.All(x => x == null)) { ModernUi.Label(card, "No history yet.", .04f, ModernUi.Muted, .06f, .6f, .94f, .8f, TextAlignmentOptions.MidlineLeft, false); return; }
        // At least 1, so the division below never divides by zero. Negative balances draw at the
        // minimum height.
        int most = Math.Max(1, balances.Max(x => x ?? 0));
        // Each of the 14 columns gets .88/14 of the width, about .063, less 12% padding on each
        // side.
        float width = .88f / balances.Count;
        for (int i = 0; i < balances.Count; i++)
        {
            if (balances[i] is not int balance) continue;
            float value = Math.Max(.015f, .66f * Math.Max(0, balance) / most);
            float left = .06f + i * width + width * .12f, right = .06f + (i + 1) * width - width * .12f;
            // Today's column uses the top bar colour to set it apart.
            Ui.Panel(card, "Column", i == balances.Count - 1 ? ModernUi.TopBar : ModernUi.Accent, left, .16f, right, .16f + value);
        }
        // Shows the live Bank.Balance rather than the last column's value.
        ModernUi.Label(card, "today " + BankApp.Money(Bank.Balance), .035f, ModernUi.Muted, .06f, .02f, .94f, .16f, TextAlignmentOptions.MidlineRight, false);
    }

    static void Standing(RectTransform card, int spentWeek)
    {
        // Spending of 70 in the week gives 10 a day.
        float perDay = spentWeek / 7f;
        // No overdue bills grade Good, one grades Fair and two or more grade Poor.
        int overdue = Bank.AllBills.Count(b => b.Status == BillStatus.Overdue);
        string grade = overdue switch
        {
            0 => "Good",
            1 => "Fair",
            _ => "Poor",
        };
        // The "lasts" line below also requires a positive balance, so its division never uses zero
        // or a negative balance.
        bool spending = perDay >= 1;
        // Below 1 a day, the line reads "Spending: little" in place of a figure.
        ModernUi.Label(card, spending ? BankApp.Money((int)Math.Round(perDay)) + " a day" : "Spending: little", .04f, ModernUi.Ink, .03f, .5f, .5f, .95f, TextAlignmentOptions.MidlineLeft, false);
        ModernUi.Label(card, "Standing: <b>" + grade + "</b>", .04f, overdue > 0 ? ModernUi.Out : ModernUi.Ink, .5f, .5f, .97f, .95f, TextAlignmentOptions.MidlineRight, false);
        // A balance of 95 at 10 a day reads "lasts ~9 days".
        ModernUi.Label(card, spending && Bank.Balance > 0 ? $"lasts ~{Math.Floor(Bank.Balance / perDay):0} days" : "", .035f, ModernUi.Muted, .03f, .05f, .5f, .5f, TextAlignmentOptions.MidlineLeft, false);
        // Shows the base rate with one decimal place.
        ModernUi.Label(card, $"Base rate {Ledger.Cruncher.Statistics.BaseRate():0.0}%", .035f, ModernUi.Muted, .5f, .05f, .97f, .5f, TextAlignmentOptions.MidlineRight, false);
    }

    // Fixed pages, clamped here so the counter cannot sit past the end
    int Paging(int count, int perPage)
    {
        // Ceiling division with at least one page: 7 bills at 3 per page gives (7 + 2) / 3 = 3,
        // and zero items gives 1.
        int pages = Math.Max(1, (count + perPage - 1) / perPage);
        // The page count is stored on the app for its page turning.
        _app.Pages = pages;
        // A page of 4 with 3 pages becomes 2, so a list that shrank never shows an empty page.
        _app.Page = Math.Clamp(_app.Page, 0, pages - 1);
        return pages;
    }

    void Pager(RectTransform c, int pages)
    {
        // With a single page no pager is drawn, which leaves the bottom strip empty.
        if (pages <= 1) return;
        RectTransform pager = Ui.Rect(c, "Pager", 0f, 0f, 1f, .1f);
        ModernUi.ButtonAt(pager, "<", () => _app.Turn(-1), 0f, .05f, .12f, .95f, false, .055f);
        // Shows the page number counting from one, such as "2 / 3".
        ModernUi.Label(pager, $"{_app.Page + 1} / {pages}", Text, ModernUi.Muted, .14f, 0f, .86f, 1f, TextAlignmentOptions.Center, false);
        ModernUi.ButtonAt(pager, ">", () => _app.Turn(1), .88f, .05f, 1f, .95f, false, .055f);
    }
}
