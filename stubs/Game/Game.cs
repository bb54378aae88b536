// Stands in for the game's own types: money and loans, game time and dates, the city, people,
// dialogs, evidence and its windows, the main menu and the in-world computers with their apps.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using SOD.Common.Helpers.DialogObjects;
using TMPro;
using UnityEngine;
using UnityEngine.UI;

public class GameplayController
{
    public static GameplayController Instance { get; internal set; }

    public int money;
    public List<LoanDebt> debt = new();
    public Dictionary<string, Evidence> evidenceDictionary = new();

    public class LoanDebt
    {
        public int companyID;
        public int debt;
        public int payments;
        public float nextPaymentDueBy;
    }

    /// <summary>Every change to the player's money goes through here; it may go below zero.</summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public void AddMoney(int addVal, bool displayMessage, string reason)
    {
        // The displayMessage and reason arguments are ignored in this stub, which only adds addVal
        // to money, whereas the game shows an on-screen message for the change when displayMessage
        // is true.
        money += addVal;
    }

    /// <summary>The company lends: the loan is listed, the money paid out, the first instalment due later.</summary>
    public void TakeLoan(Company company, int amount, int payments, float dueIn)
    {
        debt.Add(new LoanDebt { companyID = company.companyID, debt = amount, payments = payments, nextPaymentDueBy = SessionData.Instance.gameTime + dueIn });
        AddMoney(amount, true, "Loan");
    }

    /// <summary>Pays one instalment (the whole debt when there are none, at most what is left) and moves the due time on a day.</summary>
    public void DebtPayment(Company company)
    {
        var loan = debt.FirstOrDefault(d => d.companyID == company.companyID);
        if (loan == null) return;
        int pay = Math.Min(loan.payments > 0 ? loan.payments : loan.debt, loan.debt);
        AddMoney(-pay, true, "Debt payoff");
        loan.debt -= pay;
        loan.nextPaymentDueBy += 24f;
        if (loan.debt <= 0) debt.Remove(loan);
    }
}

/// <summary>Game time is in hours from midnight at the start of Monday 1 January 1979.</summary>
public class SessionData
{
    private static readonly DateTime Start = new(1979, 1, 1);

    public static SessionData Instance { get; internal set; }

    public float gameTime;
    public float decimalClock => gameTime - 24f * MathF.Floor(gameTime / 24f);

    public enum WeekDay { monday, tuesday, wednesday, thursday, friday, saturday, sunday }
    public enum Month { january, february, march, april, may, june, july, august, september, october, november, december }

    private static DateTime At(float t) => Start.AddMinutes(Math.Floor(t * 60.0));

    public string GameTimeToClock12String(float t, bool withSeconds)
        => At(t).ToString(withSeconds ? "h:mm:sstt" : "h:mmtt", CultureInfo.InvariantCulture).ToLowerInvariant();

    public string ShortDateString(float t, bool longYear)
    {
        var d = At(t);
        return longYear ? $"{d.Day}/{d.Month}/{d.Year}" : $"{d.Day}/{d.Month}/{d.Year % 100:00}";
    }

    public void ParseTimeData(float t, ref float time, ref WeekDay weekDay, ref int date, ref Month month, ref int year)
    {
        var d = At(t);
        time = t - 24f * MathF.Floor(t / 24f);
        weekDay = (WeekDay)(((int)d.DayOfWeek + 6) % 7);
        date = d.Day;
        month = (Month)(d.Month - 1);
        year = d.Year;
    }
}

public class CityData
{
    public static CityData Instance { get; internal set; }
    public List<Company> companyDirectory = new();
    public string seed;
    public string cityName;
}

public class CityControls
{
    public static CityControls Instance { get; internal set; }
    public string cityCurrency = "$";
}

public class Company
{
    public int companyID;
    public string name;
}

public class Actor : MonoBehaviour
{
}

public class Human : Actor
{
    public bool isPlayer;
    public string citizenName = "";
    public NewRoom currentRoom;

    public string GetCitizenName() => citizenName;
}

public class Citizen : Human
{
}

public class Player : Human
{
    public static Player Instance { get; internal set; }
}

public class RoomConfiguration : ScriptableObject
{
}

public class NewRoom
{
    public RoomConfiguration preset;
}

public class NewNode
{
}

public class Interactable
{
}

public class SideJob
{
}

public class AudioEvent : ScriptableObject
{
}

public class AddressPreset : ScriptableObject
{
}

/// <summary>The game's text tables, by table and key.</summary>
public static class Strings
{
    private static readonly Dictionary<(string, string), string> Table = new();

    public static string Get(string dictionary, string key) => Table.TryGetValue((dictionary, key), out var s) ? s : key;

    internal static void Set(string dictionary, string key, string value) => Table[(dictionary, key)] = value;
}

// ----- dialogs -----

public class DialogPreset : ScriptableObject
{
    public string msgID;
    public int cost;
    public bool usePercentageCost;
    public bool useSuccessTest;
}

public class EvidenceWitness
{
    public class DialogOption
    {
        public DialogPreset preset;
    }
}

public class DialogController
{
    public static DialogController Instance { get; } = new();

    public enum ForceSuccess { none, success, fail }

    /// <summary>The added dialog options the one spoken to offers: those whose logic shows them.</summary>
    public List<CustomDialog> Options(Citizen saysTo)
        => SOD.Common.Lib.Dialogs.Registered.Where(d => d.Logic?.IsDialogShown(d.Preset, saysTo, null) ?? true).ToList();

    /// <summary>
    /// The player chooses an option: its logic may force the outcome, is told of it, and then a
    /// successful option's cost is charged. Returns the reply, the first response on success.
    /// </summary>
    public string Choose(CustomDialog dialog, Citizen saysTo)
    {
        var option = new EvidenceWitness.DialogOption { preset = dialog.Preset };
        var force = dialog.Logic?.ShouldDialogSucceedOverride(this, option, saysTo, null, Player.Instance) ?? ForceSuccess.none;
        bool success = force != ForceSuccess.fail;
        dialog.Logic?.OnDialogExecute(this, saysTo, null, null, Player.Instance, success, saysTo.currentRoom, null);
        int cost = dialog.Preset.usePercentageCost ? GameplayController.Instance.money * dialog.Preset.cost / 100 : dialog.Preset.cost;
        if (success && cost > 0) GameplayController.Instance.AddMoney(-cost, true, "dialog_cost");
        var replies = dialog.Responses;
        return replies.Count == 0 ? "" : success ? replies[0] : replies[^1];
    }
}

// ----- evidence and its windows -----

public class EvidencePreset : ScriptableObject
{
    /// <summary>What a window on this kind of evidence shows.</summary>
    public GameObject windowContent;
}

public class InteractablePreset : ScriptableObject
{
    public EvidencePreset spawnEvidence;
    public Il2CppSystem.Collections.Generic.List<CruncherAppPreset> additionalApps = new();
}

public class Evidence
{
    public enum DataKey { name, photo }

    public string evID;
    public EvidencePreset preset;
}

public class Toolbox
{
    public static Toolbox Instance { get; internal set; }
    public Dictionary<string, EvidencePreset> evidencePresetDictionary = new();
    public Dictionary<string, InteractablePreset> objectPresetDictionary = new();
}

public class EvidenceCreator
{
    public static EvidenceCreator Instance { get; } = new();

    public Evidence CreateEvidence(EvidencePreset preset, string evID, object newController, Human newParent, Human newBelongsTo,
        Human newWriter, Human newReceiver, bool forceDataKeys, object passedKeys)
    {
        var evidence = new Evidence { evID = evID, preset = preset };
        GameplayController.Instance.evidenceDictionary[evID] = evidence;
        return evidence;
    }
}

public class InfoWindow : MonoBehaviour
{
    public Evidence passedEvidence;
}

public class InterfaceController
{
    public static InterfaceController Instance { get; internal set; }
    public RectTransform canvas;
    public List<InfoWindow> activeWindows = new();

    /// <summary>Opens a window on the evidence: its content is made from the preset and told to fill itself.</summary>
    public InfoWindow SpawnWindow(Evidence passedEvidence, Evidence.DataKey passedEvidenceKey, object passedInteractable, string presetName,
        bool worldInteraction, bool autoPosition, Vector2 forcePosition, object passedCase, object passedCaseElement, object passedSync, bool passDialogSuccess)
    {
        var go = new GameObject("InfoWindow");
        var rect = go.AddComponent<RectTransform>();
        rect.SetParent(canvas, false);
        rect.sizeDelta = new Vector2(640, 900);
        rect.anchoredPosition = forcePosition;
        var window = go.AddComponent<InfoWindow>();
        window.passedEvidence = passedEvidence;
        if (passedEvidence.preset.windowContent != null) UnityEngine.Object.Instantiate(passedEvidence.preset.windowContent, rect);
        foreach (var c in go.GetComponentsInChildren<BankStatementContentController>())
        {
            c.parentWindow = window;
            c.CheckEnabled();
        }
        activeWindows.Add(window);
        return window;
    }
}

public class BankStatementEntryController : MonoBehaviour
{
    public TextMeshProUGUI descriptionText, amountText, balanceText;

    public void Setup(string description, int amount, int balance)
    {
        var currency = CityControls.Instance?.cityCurrency ?? "";
        descriptionText.text = description;
        amountText.text = (amount < 0 ? "-" : "+") + currency + Math.Abs(amount);
        balanceText.text = currency + balance;
    }
}

public class BankStatementContentController : MonoBehaviour
{
    public InfoWindow parentWindow;
    public GameObject entryPrefab;
    public VerticalLayoutGroup entryLayoutGroup;
    public TextMeshProUGUI descriptionText;
    public List<BankStatementEntryController> spawnedEntries = new();

    /// <summary>The game's own fill names the evidence it shows.</summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public void CheckEnabled()
    {
        descriptionText.text = parentWindow?.passedEvidence?.preset?.name ?? "";
    }
}

// ----- the main menu and the computers -----

public class MainMenuController : MonoBehaviour
{
    [MethodImpl(MethodImplOptions.NoInlining)]
    private void Start()
    {
        Console.WriteLine("[game] main menu");
    }
}

public class CruncherAppPreset : ScriptableObject
{
    public Il2CppSystem.Collections.Generic.List<GameObject> appContent = new();
    public Il2CppSystem.Collections.Generic.List<AddressPreset> onlyInAddresses = new();
    public Sprite desktopIcon;
}

public class CruncherAppContent : MonoBehaviour
{
    public ComputerController controller;

    public CruncherAppContent() { }
    public CruncherAppContent(IntPtr pointer) : base(pointer) { }

    public virtual void Setup(ComputerController cc)
    {
        controller = cc;
        OnSetup();
    }

    public virtual void OnSetup() { }

    public virtual void PrintButton() { }
}

public class VMailApp : CruncherAppContent
{
    public override void OnSetup()
    {
        transform.Find("Exit")?.GetComponent<Button>()?.onClick.AddListener((Action)controller.OnAppExit);
    }
}

public class DesktopIcon : MonoBehaviour
{
    public CruncherAppPreset preset;
    public RectTransform rect;
}

/// <summary>The desktop: an icon, labelled from the "computer" strings, for each of the computer's apps but Login.</summary>
public class DesktopApp : CruncherAppContent
{
    public List<DesktopIcon> spawnedIcons = new();

    [MethodImpl(MethodImplOptions.NoInlining)]
    public override void OnSetup()
    {
        foreach (var app in controller.preset.additionalApps.Where(a => a.name != "Login"))
        {
            var go = new GameObject(app.name);
            var rect = go.AddComponent<RectTransform>();
            rect.SetParent(transform, false);
            rect.anchorMin = rect.anchorMax = new Vector2(0f, 1f);
            rect.sizeDelta = new Vector2(120, 100);
            rect.anchoredPosition = new Vector2(90 + 140 * spawnedIcons.Count, -80);
            go.AddComponent<Image>().sprite = app.desktopIcon;
            var opens = app;
            go.AddComponent<Button>().onClick.AddListener((Action)(() => controller.OpenApp(opens)));
            Game.Label(rect, "Label", Strings.Get("computer", app.name.ToLowerInvariant()), 0f, 0f, 1f, 0.3f);
            var icon = go.AddComponent<DesktopIcon>();
            icon.preset = app;
            icon.rect = rect;
            spawnedIcons.Add(icon);
        }
    }
}

/// <summary>A computer's screen, its own fixed-size rect; it shows the desktop or one app.</summary>
public class ComputerController : MonoBehaviour
{
    public Human loggedInAs;
    public InteractablePreset preset;
    public CruncherAppPreset desktop;
    public CruncherAppContent currentApp;

    public void Login(Human who)
    {
        loggedInAs = who;
        OpenApp(desktop);
    }

    public void OpenApp(CruncherAppPreset app)
    {
        if (currentApp != null) UnityEngine.Object.DestroyImmediate(currentApp.gameObject);
        var screen = UnityEngine.Object.Instantiate(app.appContent[0], transform);
        currentApp = screen.GetComponent<CruncherAppContent>();
        currentApp.Setup(this);
    }

    public void OnAppExit() => OpenApp(desktop);
}

public class ComputerOSMultiSelect : MonoBehaviour
{
    public GameObject elementPrefab;
}

public class ComputerOSMultiSelectElement : MonoBehaviour
{
    public TextMeshProUGUI elementText, elementText2;
}

public class ComputerOSUIComponent : MonoBehaviour
{
    public AudioEvent sfx;
    public Button button;
}

public class ComputerAutoTextController : MonoBehaviour
{
}
