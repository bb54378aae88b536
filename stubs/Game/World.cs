// Stands in for the game's content and its own flows: the few objects a plug-in looks up by name
// (the mail app and its screen, the login and desktop apps, the computer presets, the bank
// statement evidence and its window) made in code, and starting, saving, loading and deleting a
// game, with the game's own save file of money, time and loans.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.Json;
using SOD.Common.Helpers;
using SOD.Common.Lib;
using TMPro;
using UnityEngine;
using UnityEngine.UI;

public static class Game
{
    /// <summary>Where the game keeps its saves.</summary>
    public static string SavesFolder = "saves";

    /// <summary>Made of the prefabs, under a hidden parent so their components never run.</summary>
    private static GameObject _prefabs;
    private static CruncherAppPreset _desktop;

    public static Citizen Clerk { get; private set; }

    /// <summary>Makes the content, then the main menu, whose Start runs on the next frame.</summary>
    public static void Boot()
    {
        _prefabs = new GameObject("Prefabs");
        _prefabs.SetActive(false);
        Toolbox.Instance = new Toolbox();

        Strings.Set("computer", "login", "Login");
        Strings.Set("computer", "vmail", "Vmail");
        var login = App("Login", "LoginApp", root => root.gameObject.AddComponent<CruncherAppContent>());
        var mail = App("VMail", "VMailApp", MailScreen);
        _desktop = App("Desktop", "DesktopApp", root => root.gameObject.AddComponent<DesktopApp>());
        foreach (var (name, apps) in new[] { ("ComputerCruncher", new[] { login, mail }), ("CruncherLaptop", new[] { mail }) })
        {
            var computer = ScriptableObject(new InteractablePreset(), name);
            computer.additionalApps.AddRange(apps);
            Toolbox.Instance.objectPresetDictionary[name] = computer;
        }

        var statement = ScriptableObject(new EvidencePreset(), "BankStatement");
        statement.windowContent = StatementScreen();
        Toolbox.Instance.evidencePresetDictionary[statement.name] = statement;

        var canvas = new GameObject("Canvas").AddComponent<RectTransform>();
        canvas.sizeDelta = new Vector2(1920, 1080);
        InterfaceController.Instance = new InterfaceController { canvas = canvas };

        new GameObject("MainMenu").AddComponent<MainMenuController>();
    }

    /// <summary>A new game: the player with their money at nine in the morning, and a clerk at the City Hall desk.</summary>
    public static void NewGame(string playerName, int money)
    {
        SaveGame.BeforeNewGame();
        GameplayController.Instance = new GameplayController { money = money };
        SessionData.Instance = new SessionData { gameTime = 9f };
        CityData.Instance = new CityData { cityName = "Harbour City", seed = "harbour-1979" };
        CityData.Instance.companyDirectory.Add(new Company { companyID = 1, name = "City Hall" });
        CityControls.Instance = new CityControls();

        Player.Instance = new GameObject("Player").AddComponent<Player>();
        Player.Instance.isPlayer = true;
        Player.Instance.citizenName = playerName;
        Clerk = new GameObject("Clerk").AddComponent<Citizen>();
        Clerk.citizenName = "Desk clerk";
        Clerk.currentRoom = new NewRoom { preset = ScriptableObject(new RoomConfiguration(), "CityHallLobby") };
    }

    /// <summary>The company of that name, added to the city when there is none.</summary>
    public static Company Company(string name)
    {
        var list = CityData.Instance.companyDirectory;
        var company = list.FirstOrDefault(c => c.name == name);
        if (company == null) list.Add(company = new Company { companyID = list.Max(c => c.companyID) + 1, name = name });
        return company;
    }

    /// <summary>A Cruncher computer, its screen 1024 by 768, logged in as who.</summary>
    public static ComputerController Computer(Human who)
    {
        var screen = new GameObject("Computer").AddComponent<RectTransform>();
        screen.sizeDelta = new Vector2(1024, 768);
        var computer = screen.gameObject.AddComponent<ComputerController>();
        computer.preset = Toolbox.Instance.objectPresetDictionary["ComputerCruncher"];
        computer.desktop = _desktop;
        computer.Login(who);
        return computer;
    }

    private record Saved(int Money, float GameTime, List<GameplayController.LoanDebt> Debt);

    private static readonly JsonSerializerOptions Fields = new() { IncludeFields = true };

    private static SaveGameArgs Args(string name) => new(Path.GetFullPath(Path.Combine(SavesFolder, name + ".sav")));

    public static void Save(string name)
    {
        var args = Args(name);
        SaveGame.BeforeSave(args);
        var g = GameplayController.Instance;
        File.WriteAllText(args.FilePath, JsonSerializer.Serialize(new Saved(g.money, SessionData.Instance.gameTime, g.debt), Fields));
    }

    /// <summary>Restores the money, time and loans of the save between the two load events.</summary>
    public static void Load(string name)
    {
        var args = Args(name);
        if (!File.Exists(args.FilePath)) throw new FileNotFoundException("no such save", args.FilePath);
        SaveGame.BeforeLoad(args);
        var saved = JsonSerializer.Deserialize<Saved>(File.ReadAllText(args.FilePath), Fields);
        GameplayController.Instance.money = saved.Money;
        GameplayController.Instance.debt = saved.Debt;
        SessionData.Instance.gameTime = saved.GameTime;
        SaveGame.AfterLoad(args);
    }

    public static void Delete(string name)
    {
        var args = Args(name);
        SaveGame.BeforeDelete(args);
        File.Delete(args.FilePath);
        var data = Path.ChangeExtension(args.FilePath, ".data");
        if (Directory.Exists(data) && !Directory.EnumerateFileSystemEntries(data).Any()) Directory.Delete(data);
    }

    // ----- content -----

    private static T ScriptableObject<T>(T obj, string name) where T : UnityEngine.ScriptableObject
    {
        obj.name = name;
        return obj;
    }

    private static CruncherAppPreset App(string name, string screenName, Action<RectTransform> build)
    {
        var root = Node(_prefabs.transform, screenName, 0f, 0f, 1f, 1f);
        build(root);
        var app = ScriptableObject(new CruncherAppPreset(), name);
        app.appContent.Add(root.gameObject);
        return app;
    }

    internal static RectTransform Node(Transform parent, string name, float x0, float y0, float x1, float y1)
    {
        var r = new GameObject(name).AddComponent<RectTransform>();
        r.SetParent(parent, false);
        r.anchorMin = new Vector2(x0, y0);
        r.anchorMax = new Vector2(x1, y1);
        return r;
    }

    internal static TextMeshProUGUI Label(Transform parent, string name, string text, float x0, float y0, float x1, float y1)
    {
        var t = Node(parent, name, x0, y0, x1, y1).gameObject.AddComponent<TextMeshProUGUI>();
        t.text = text;
        t.font = new TMP_FontAsset { name = "CruncherMono" };
        return t;
    }

    /// <summary>The mail screen: title, Exit, the conversation list and the reader.</summary>
    private static void MailScreen(RectTransform root)
    {
        root.gameObject.AddComponent<VMailApp>();
        Label(root, "AppTitleText", "Vmail", 0.02f, 0.9f, 0.6f, 1f);

        var exit = Node(root, "Exit", 0.85f, 0.9f, 0.99f, 0.99f);
        exit.gameObject.AddComponent<Image>();
        exit.gameObject.AddComponent<Button>();
        var click = exit.gameObject.AddComponent<ComputerOSUIComponent>();
        click.sfx = ScriptableObject(new AudioEvent(), "ComputerClick");
        click.button = exit.GetComponent<Button>();
        Label(exit, "Text (TMP)", "Close", 0f, 0f, 1f, 1f);

        var list = Node(root, "VmaiList", 0.02f, 0.05f, 0.35f, 0.88f).gameObject.AddComponent<ComputerOSMultiSelect>();
        var element = Node(_prefabs.transform, "VmailElement", 0f, 0f, 1f, 0.1f);
        var row = element.gameObject.AddComponent<ComputerOSMultiSelectElement>();
        row.elementText = Label(element, "Subject", "", 0f, 0.5f, 1f, 1f);
        row.elementText2 = Label(element, "From", "", 0f, 0f, 1f, 0.5f);
        list.elementPrefab = element.gameObject;
        Node(list.transform, "ScrollUp", 0.9f, 0.9f, 1f, 1f).gameObject.AddComponent<Button>();

        var display = Node(root, "VmailDisplay", 0.37f, 0.05f, 0.98f, 0.88f);
        var text = Label(Node(Node(display, "VmaiDisplay", 0f, 0f, 1f, 1f), "ElementParent", 0f, 0f, 1f, 1f), "VmailText", "No messages.", 0f, 0f, 1f, 1f);
        text.gameObject.AddComponent<ComputerAutoTextController>();
    }

    /// <summary>The bank statement window: a title, a description and the entries, each from the entry prefab.</summary>
    private static GameObject StatementScreen()
    {
        var root = Node(_prefabs.transform, "BankStatement", 0f, 0f, 1f, 1f);
        var c = root.gameObject.AddComponent<BankStatementContentController>();
        Label(root, "Title", "Bank statement", 0.03f, 0.92f, 0.97f, 0.99f);
        c.descriptionText = Label(root, "Description", "", 0.03f, 0.85f, 0.97f, 0.92f);
        c.entryLayoutGroup = Node(root, "Entries", 0.03f, 0.03f, 0.97f, 0.84f).gameObject.AddComponent<VerticalLayoutGroup>();

        var entry = Node(_prefabs.transform, "Entry", 0f, 1f, 1f, 1f);
        entry.sizeDelta = new Vector2(0, 40);
        var e = entry.gameObject.AddComponent<BankStatementEntryController>();
        e.descriptionText = Label(entry, "Description", "", 0f, 0f, 0.6f, 1f);
        e.amountText = Label(entry, "Amount", "", 0.6f, 0f, 0.8f, 1f);
        e.balanceText = Label(entry, "Balance", "", 0.8f, 0f, 1f, 1f);
        c.entryPrefab = entry.gameObject;
        return root.gameObject;
    }
}
