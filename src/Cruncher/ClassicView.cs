using System;
using System.Collections.Generic;
using System.Linq;
using Il2CppInterop.Runtime.InteropTypes.Arrays;
using UnityEngine;
using UnityEngine.UI;
using TMPro;
using Ledger.Model;
using static Ledger.Cruncher.BankApp;

namespace Ledger.Cruncher;

/// <summary>
/// The Cruncher Bank view: an eMail-shaped window holding five text-only
/// tiles down the left, a header strip across the top, a scrolling body for
/// the rows of the open tile, and a button strip at the bottom.
///
/// Every tile is text and buttons.
///
/// The area is found at build time rather than written in, because the eMail
/// window's size is the game's to change. The conversation list and the
/// display where a conversation opens together make eMail's content area,
/// and when both are missing a fixed area stands in.
/// </summary>
sealed class ClassicView : IView
{
    // What eMail stacks inside its window when a conversation is open.
    static readonly string[] MailContent = { "VmaiList", "VmailDisplay" };

    private readonly BankApp _app;
    private readonly bool _retro;
    private RectTransform _tiles, _header, _body, _actions;
    private int _rows = 6;

    public ClassicView(BankApp app, bool retro)
    {
        _app = app;
        _retro = retro;
        Ui.UsePalette(retro);
    }

    public void Build(RectTransform root)
    {
        var content = _app.transform;
        (float x0, float y0, float x1, float y1) area;

        if (_retro)
        {
            // The whole Cruncher is the window, so everything else on the
            // desktop goes, icons included.
            for (int i = 0; i < content.childCount; i++)
                content.GetChild(i).gameObject.SetActive(false);

            area = RetroWindow(content);
        }
        else
        {
            area = MailArea(root) ?? (0.01f, 0.01f, 0.99f, 0.88f);

            // Hide the conversation list and reader, or they sit on top of us.
            foreach (var name in MailContent)
                content.Find(name)?.gameObject.SetActive(false);
        }

        // This is created after the retro loop has switched off the existing children, so it is
        // not among them and stays visible.
        var ui = Ui.Rect(content, "LedgerUI", area.x0, area.y0, area.x1, area.y1);

        // The five tiles take the left of the window, full height; the
        // header and the body share what is left.
        _tiles = Ui.Rect(ui, "Tiles", 0f, 0f, 0.36f, 1f);
        _header = Ui.Frame(ui, "Header", Ui.Field, false, 0.37f, 0.79f, 1f, 1f);
        var body = Ui.Frame(ui, "Body", Ui.Field, false, 0.37f, 0.12f, 1f, 0.78f);
        _body = Ui.Rect(body, "Rows", 0.015f, 0.02f, 0.985f, 0.98f);
        _actions = Ui.Rect(ui, "Actions", 0.37f, 0f, 1f, 0.11f);

        // Rows stop at whole lines, so the page never shows a letter cut
        // through its middle.
        _rows = Math.Max(3, (int)(_body.rect.height / Ui.Size(Ui.RowH)));

        if (Plugin.Cfg.DebugLogging.Value)
            Plugin.Log.LogInfo($"[cruncher] bank app area ({area.x0:0.###},{area.y0:0.###})-({area.x1:0.###},{area.y1:0.###}), {_rows} rows");
    }

    /// <summary>
    /// Draws its own window over the whole Cruncher face, so it reads as an
    /// application someone opened rather than part of the phone.
    /// </summary>
    private (float x0, float y0, float x1, float y1) RetroWindow(Transform t)
    {
        var window = Ui.Dither(t, "LedgerWindow", 0f, 0f, 1f, 1f, Ui.WindowTop, Color.Lerp(Ui.WindowTop, Ui.WindowBottom, 0.5f), Ui.WindowBottom, 0.004f);
        var title = Ui.Dither(window, "Title", 0f, 0.91f, 1f, 1f, Ui.TitleTop, Ui.TitleMid, Ui.TitleBottom, 0.0035f);
        Ui.Panel(window, "TitleLine", Ui.Outline, 0f, 0.905f, 1f, 0.91f);

        Ui.Label(title, "Ledger", 0.055f, Ui.TitleText, 0.02f, 0f, 0.70f, 1f, TextAlignmentOptions.Left, Ui.TitleFont);
        Ui.ButtonAt(window, "Exit", _app.Exit, 0.82f, 0.915f, 0.995f, 0.995f, false, 0.05f);

        // Nothing to keep clear under a full-face window.
        return (0.008f, 0.012f, 0.992f, 0.895f);
    }

    /// <summary>
    /// The area eMail's own window gives the mail client, as fractions of
    /// the root's rectangle, measured from the world corners of its parts.
    /// </summary>
    private (float x0, float y0, float x1, float y1)? MailArea(RectTransform root)
    {
        // The bounds start inverted so the first corner seen sets both ends. After that they only
        // widen, giving the union of the list and the display.
        float x0 = 1, y0 = 1, x1 = 0, y1 = 0;
        bool found = false;
        // GetWorldCorners fills four corners, so one four-element array is reused for both parts.
        var corners = new Il2CppStructArray<Vector3>(4);
        var frame = root.rect;

        foreach (var name in MailContent)
        {
            var content = _app.transform.Find(name)?.GetComponent<RectTransform>();
            if (content == null) continue;

            content.GetWorldCorners(corners);
            for (int i = 0; i < 4; i++)
            {
                // A world corner is moved into the root's local space, then made a fraction of the
                // root's rect. With xMin -400 and width 800, local x 0 gives 0.5.
                var local = root.InverseTransformPoint(corners[i]);
                float x = (local.x - frame.xMin) / frame.width;
                float y = (local.y - frame.yMin) / frame.height;
                x0 = Math.Min(x0, x); x1 = Math.Max(x1, x);
                y0 = Math.Min(y0, y); y1 = Math.Max(y1, y);
            }
            found = true;
        }

        // A union narrower or shorter than 30% of the root is not taken as eMail's window. Null
        // makes Build fall back to the fixed area.
        if (!found || x1 - x0 < 0.3f || y1 - y0 < 0.3f) return null;

        // The parts may reach past the root, so each edge is kept inside 0..1.
        return (Math.Clamp(x0, 0f, 1f), Math.Clamp(y0, 0f, 1f),
                Math.Clamp(x1, 0f, 1f), Math.Clamp(y1, 0f, 1f));
    }

    // --- rendering -------------------------------------------------------

    public void Render()
    {
        // Before Build has made the four areas there is nothing to draw into, so Render does
        // nothing.
        if (_tiles == null || _header == null || _body == null || _actions == null) return;

        Ui.Clear(_tiles);
        Ui.Clear(_header);
        Ui.Clear(_body);
        Ui.Clear(_actions);

        var header = new List<string>();
        var lines = new List<Ui.Line>();
        var actions = new List<(string, Action)>();

        if (!_app.Mine)
        {
            // A single full-height tile with a click that does nothing. No tile leads to any data
            // for someone who is not the owner.
            Tile(0, 1, "Account", "Locked", Ui.Grey, true, () => { });
            header.Add("Access restricted");
            header.Add("Log in under your own name");
            header.Add("to see your account.");
        }
        else
        {
            Tiles();

            // The Statistics tile's work lives in Statistics.
            switch (_app.Current)
            {
                case BankApp.Tab.Statement: StatementScreen(header, lines, actions); break;
                case BankApp.Tab.Statistics: Statistics.Fill(header, lines); break;
                case BankApp.Tab.Bills: BillsScreen(header, lines); break;
                case BankApp.Tab.Accounts: AccountsScreen(header, lines); break;
                default: AccountScreen(header, lines); break;
            }
        }

        if (_app.Notice.Length > 0)
        {
            while (header.Count < 3) header.Add("");
            // A notice always takes the third header line, padding with blanks first and replacing
            // whatever line the screen put there.
            header[2] = $"<color={Ui.Tag(Ui.Out)}>{_app.Notice}</color>";
        }

        Header(header);

        var pages = Ui.Pages(lines, _rows);
        _app.Pages = pages.Count;
        // This clamp keeps the page in range when the list shrinks between renders. It relies on
        // Ui.Pages returning at least one page even for an empty list, because Math.Clamp throws
        // when its maximum (Pages - 1) is below its minimum.
        _app.Page = Math.Clamp(_app.Page, 0, _app.Pages - 1);
        Ui.Draw(_body, pages[_app.Page]);

        Actions(actions);
    }

    /// <summary>
    /// The header strip fills: the title large at the top, and up to two
    /// lines that support it beneath.
    /// </summary>
    private void Header(List<string> header)
    {
        if (header.Count > 0)
            Ui.Label(_header, header[0], Ui.Caps, Ui.Ink, 0.025f, 0.66f, 0.975f, 0.98f, TextAlignmentOptions.Left, Ui.CapsFont);
        if (header.Count > 1)
            Ui.Label(_header, header[1], Ui.Text, Ui.Ink, 0.025f, 0.34f, 0.975f, 0.66f, TextAlignmentOptions.Left);
        if (header.Count > 2)
            Ui.Label(_header, header[2], Ui.Text, Ui.Grey, 0.025f, 0.02f, 0.975f, 0.34f, TextAlignmentOptions.Left);
    }

    /// <summary>
    /// The strip under the body: the action buttons centred between the
    /// pager arrows, so a player reaches everything on a tile without
    /// scrolling. With no actions it holds the page number instead.
    /// </summary>
    private void Actions(List<(string, Action)> actions)
    {
        bool paging = _app.Pages > 1;

        // The arrows stay on screen but are disabled on a single page and at either end.
        Ui.ButtonAt(_actions, "<", () => _app.Turn(-1), 0f, 0f, 0.12f, 1f, !paging || _app.Page == 0, 0.055f);
        Ui.ButtonAt(_actions, ">", () => _app.Turn(1), 0.88f, 0f, 1f, 1f, !paging || _app.Page >= _app.Pages - 1, 0.055f);

        if (actions.Count == 0)
        {
            Ui.Frame(_actions, "Plate", Ui.Pale, false, 0.135f, 0f, 0.865f, 1f);
            // Pages are counted from zero internally and shown from one.
            if (paging) Ui.Label(_actions, $"{_app.Page + 1} / {_app.Pages}", Ui.Text, Ui.Grey, 0.135f, 0f, 0.865f, 1f, TextAlignmentOptions.Center);
            return;
        }

        // The buttons share 0.73 of the width between the arrows (0.135..0.865). Two actions get
        // 0.365 each, the second starting at 0.5.
        float span = 0.73f / actions.Count;
        for (int i = 0; i < actions.Count; i++)
        {
            var (text, action) = actions[i];
            float x0 = 0.135f + i * span;
            // Only buttons after the first give up 0.01 at their left, leaving a gap between
            // neighbours but none beside the arrow.
            Ui.ButtonAt(_actions, text, action, x0 + (i > 0 ? 0.01f : 0f), 0f, x0 + span, 1f, false, Ui.Text);
        }
    }

    /// <summary>
    /// The five tiles, stacked down the left. The one for the screen the
    /// body is showing is drawn pale.
    /// </summary>
    private void Tiles()
    {
        float now = SessionData.Instance.gameTime;
        // 168 is 7 × 24, matching the "7 days" span the statement header reports over the same
        // window.
        var week = Journal.Entries.Where(e => e.Account == "main" && e.T >= now - 168f).ToList();
        // Outgoing amounts are negative, so their sum is negated to show spending as a positive
        // figure. Entries Internal reports are left out.
        int spent = -week.Where(e => e.Amount < 0 && !Internal(e)).Sum(e => e.Amount);
        var unpaid = Bank.AllBills.Where(b => b.Status != BillStatus.Paid).ToList();
        int overdue = unpaid.Count(b => b.Status == BillStatus.Overdue);
        int accounts = Bank.Accounts.Count();

        var on = _app.Current;
        Tile(0, 5, "Account", "Balance " + Money(Bank.Balance), Ui.Grey, on == BankApp.Tab.Account, () => _app.Open(BankApp.Tab.Account));
        Tile(1, 5, "Statement", $"{week.Count} this week", Ui.Grey, on == BankApp.Tab.Statement, () => _app.Open(BankApp.Tab.Statement));
        Tile(2, 5, "Statistics", Money(spent) + " spent", Ui.Grey, on == BankApp.Tab.Statistics, () => _app.Open(BankApp.Tab.Statistics));
        Tile(3, 5, "Bills", overdue > 0 ? $"{overdue} overdue" : unpaid.Count > 0 ? $"{unpaid.Count} due" : "Nothing due",
             overdue > 0 ? Ui.Out : unpaid.Count > 0 ? Ui.Warn : Ui.Grey, on == BankApp.Tab.Bills, () => _app.Open(BankApp.Tab.Bills));
        Tile(4, 5, "Accounts", accounts > 0 ? $"{accounts} open" : "None yet", Ui.Grey, on == BankApp.Tab.Accounts, () => _app.Open(BankApp.Tab.Accounts));
    }

    private void Tile(int index, int count, string title, string subtitle, Color subColour, bool on, Action click)
    {
        // From the top of the strip down: Account, Statement, Statistics,
        // Bills, Accounts, with a gutter between each pair.
        float height = (1f - 0.012f * (count - 1)) / count;
        // With five tiles each is (1 - 0.048) / 5 = 0.1904 tall. Tile 1 then spans 0.5952..0.7976,
        // one tile plus a 0.012 gutter below the top one.
        float y1 = 1f - index * (height + 0.012f), y0 = y1 - height;

        // The tile that stands for the open screen is drawn pale; the
        // whole tile is the button.
        var (tile, body) = Ui.Framed(_tiles, "Tile", on ? Ui.Pale : Ui.Field, true, 0f, y0, 1f, y1, Ui.BevelW);
        Ui.Label(body, title, Ui.Caps, Ui.Ink, 0.05f, 0.50f, 0.97f, 0.95f, TextAlignmentOptions.Left, Ui.CapsFont);
        Ui.Label(body, subtitle, Ui.Text, subColour, 0.05f, 0.05f, 0.97f, 0.50f, TextAlignmentOptions.Left);
        Ui.Clickable(tile, click);
    }

    // --- the account tile ------------------------------------------------

    private void AccountScreen(List<string> header, List<Ui.Line> lines)
    {
        float now = SessionData.Instance.gameTime;
        // Subtracting the clock reading from gameTime gives the start of today. That holds only
        // while both are in the same unit.
        float midnight = now - SessionData.Instance.decimalClock;

        int net = Journal.Entries.Where(e => e.Account == "main" && e.T >= midnight && !Internal(e)).Sum(e => e.Amount);

        header.Add("Current account");
        header.Add("Balance: " + Money(Bank.Balance));
        header.Add(Holder() + " · today " + Signed(net));

        // What is next, with the button to pay it without leaving the screen.
        var unpaid = Bank.AllBills.Where(b => b.Status != BillStatus.Paid).ToList();
        if (unpaid.Count > 0)
        {
            lines.Add(Ui.Line.Strip("Upcoming"));
            foreach (var b in unpaid) lines.Add(BillLine(b, now));
        }

        var named = Bank.Accounts.OrderBy(a => a.Title).ToList();
        if (named.Count > 0)
        {
            lines.Add(Ui.Line.Strip("Bill accounts"));
            foreach (var a in named)
            {
                var line = Ui.Line.Text(a.Title, Money(a.Balance));
                line.Buttons = new List<(string, Action)> { ("+" + Money(BankApp.Step), () => _app.Deposit(a.Id)) };
                lines.Add(line);
            }
        }

        lines.Add(Ui.Line.Strip("Recent"));
        // Reversing before Take gives the last six entries in Journal order, newest first when
        // entries are appended as they happen.
        var recent = Journal.Entries.Where(e => e.Account == "main").Reverse().Take(6).ToList();
        if (recent.Count == 0) lines.Add(Ui.Line.Text("No transactions yet.", "", Ui.Grey));
        foreach (var e in recent)
            lines.Add(Ui.Line.Text(Clock(e.T) + " " + Memo(e), Signed(e.Amount), null, e.Amount >= 0 ? Ui.In : Ui.Out));
    }

    private Ui.Line BillLine(IBill b, float now)
    {
        var colour = b.Status == BillStatus.Overdue ? Ui.Out : b.Status == BillStatus.Due ? Ui.Warn : Ui.Ink;
        // An overdue bill shows the word in place of a day, since its due day has passed.
        string when = b.Status == BillStatus.Overdue ? "overdue" : Day(b.DueAt, now);
        var line = Ui.Line.Text(b.Title, Money(b.AmountDue) + " " + when, null, colour);
        line.Buttons = new List<(string, Action)> { ("Pay", () => _app.Pay(b)) };
        return line;
    }

    // --- the statement tile ------------------------------------------------

    private void StatementScreen(List<string> header, List<Ui.Line> lines, List<(string, Action)> actions)
    {
        float now = SessionData.Instance.gameTime;

        // The per-account history, reached from the Accounts tile: that
        // account's own lines replace the statement until the list is opened
        // again.
        Account? account = _app.History != null ? Bank.GetAccount(_app.History) : null;
        // A history id whose account no longer exists is dropped, so this render and later ones
        // fall back to the main statement.
        if (_app.History != null && account == null) _app.History = null;

        string id = account?.Id ?? "main";
        int balance = account?.Balance ?? Bank.Balance;
        var week = Journal.Entries.Where(e => e.Account == id && e.T >= now - 168f && !Internal(e)).ToList();

        // For an account, the summary is its own: the title names it, the
        // balance is what it is, and both counts are over its own log.
        header.Add(account != null ? account.Title : "Statement");
        header.Add("Balance " + Money(balance));
        header.Add($"7 days: in {Money(week.Where(e => e.Amount > 0).Sum(e => e.Amount))}, out {Money(-week.Where(e => e.Amount < 0).Sum(e => e.Amount))}");

        var shown = _app.Show;
        // The In/Out filter applies only to the main statement; an account's history always shows
        // everything. In keeps amounts above zero and Out keeps those below, so zero-amount
        // entries appear only under All.
        var entries = Journal.Entries.Where(e => e.Account == id && (account != null || shown == BankApp.Filter.All || (shown == BankApp.Filter.In ? e.Amount > 0 : e.Amount < 0))).Reverse().ToList();
        if (entries.Count == 0) lines.Add(Ui.Line.Text("No transactions yet.", "", Ui.Grey));

        // Each day's own run of lines follows a strip holding the date. The
        // row is left, time, item; middle, the amount; right, the balance.
        string? last = null;
        foreach (var e in entries)
        {
            string day = LongDay(e.T);
            // Entries run newest first, so a new date strip starts each time the day changes. One
            // day's entries share a single strip.
            if (day != last) { lines.Add(Ui.Line.Strip(day)); last = day; }

            lines.Add(new Ui.Line
            {
                Kind = Ui.Kind.Entry,
                Left = Clock(e.T) + " " + Memo(e),
                Mid = Signed(e.Amount),
                MidColour = e.Amount >= 0 ? Ui.In : Ui.Out,
                Right = Money(e.Balance),
            });
        }

        // The account's own history closes, or else the filter turns.
        if (account != null) actions.Add(("Back", _app.CloseHistory));
        else actions.Add(("Show: " + shown, _app.NextFilter));
    }

    // --- the bills tile ----------------------------------------------------

    private void BillsScreen(List<string> header, List<Ui.Line> lines)
    {
        float now = SessionData.Instance.gameTime;
        var unpaid = Bank.AllBills.Where(b => b.Status != BillStatus.Paid).ToList();

        header.Add("Bills");
        header.Add(unpaid.Count == 0 ? "Nothing due" : $"{unpaid.Count} due, {Money(unpaid.Sum(b => b.AmountDue))} in all");
        header.Add("Your balance " + Money(Bank.Balance));

        if (unpaid.Count == 0) lines.Add(Ui.Line.Text("Nothing due.", "", Ui.Grey));

        // Every bill is a strip with the payee, its line with the Pay
        // button, and a quiet line saying which account the money comes
        // from, or when the bill is due.
        foreach (var b in unpaid)
        {
            lines.Add(Ui.Line.Strip(b.Payee));
            lines.Add(BillLine(b, now));
            var from = b.AccountId != null ? Bank.GetAccount(b.AccountId) : null;
            var line = Ui.Line.Text(from != null ? "from " + from.Title : "due " + Date(b.DueAt),
                                    from != null ? Money(from.Balance) : Clock(b.DueAt), Ui.Grey, Ui.Grey);
            // This marks the source line to stay on the same page as the bill line it describes.
            line.KeepWithPrevious = true;
            lines.Add(line);
        }
    }

    // --- the accounts tile -------------------------------------------------

    private void AccountsScreen(List<string> header, List<Ui.Line> lines)
    {
        var named = Bank.Accounts.OrderBy(a => a.Title).ToList();

        header.Add("Bill accounts");
        header.Add("One press moves " + Money(BankApp.Step));
        header.Add("Current account " + Money(Bank.Balance));

        if (named.Count == 0)
        {
            lines.Add(Ui.Line.Text("No bill accounts yet."));
            lines.Add(Ui.Line.Text("Mods that bill you open them.", "", Ui.Grey));
        }

        // An account is a strip naming it plus one row with its balance and
        // the ways to change it.
        foreach (var a in named)
        {
            lines.Add(Ui.Line.Strip(a.Title));

            // A Locked account is labelled Prepaid; every other kind, Withdrawable included, Savings.
            var line = Ui.Line.Text(a.Kind == AccountKind.Locked ? "Prepaid" : "Savings", Money(a.Balance));
            line.Buttons = new List<(string, Action)> { ("+" + Money(BankApp.Step), () => _app.Deposit(a.Id)) };
            // Only Withdrawable accounts get a withdraw button; the others can only be paid into
            // or read.
            if (a.Kind == AccountKind.Withdrawable)
                line.Buttons.Add(("-" + Money(BankApp.Step), () => _app.Withdraw(a.Id)));
            line.Buttons.Add(("Log", () => _app.OpenHistory(a.Id)));
            lines.Add(line);
        }
    }
}
