// Stands in for the shared modding library (SOD.Common): the save-game events with a data folder
// per save, the dialog builder that adds options to the game's dialogs, and the game's strings.
using System;
using System.Collections.Generic;
using System.IO;
using SOD.Common.Helpers;
using SOD.Common.Helpers.DialogObjects;

namespace SOD.Common.Helpers
{
    public class SaveGameArgs : EventArgs
    {
        public SaveGameArgs(string filePath) { FilePath = filePath; }
        /// <summary>The game's own save file; null for a new game.</summary>
        public string FilePath { get; }
    }
}

namespace SOD.Common.Helpers.DialogObjects
{
    public interface IDialogLogic
    {
        bool IsDialogShown(DialogPreset preset, Citizen saysTo, SideJob jobRef);

        DialogController.ForceSuccess ShouldDialogSucceedOverride(DialogController instance, EvidenceWitness.DialogOption dialog,
            Citizen saysTo, NewNode where, Actor saidBy);

        void OnDialogExecute(DialogController instance, Citizen saysTo, Interactable saysToInteractable, NewNode where,
            Actor saidBy, bool success, NewRoom roomRef, SideJob jobRef);
    }

    public class CustomDialog
    {
        public string Text { get; internal set; }
        public IDialogLogic Logic { get; internal set; }
        public List<string> Responses { get; } = new();
        public DialogPreset Preset { get; internal set; }
    }

    public class DialogBuilder
    {
        private readonly CustomDialog _dialog = new();
        private Action<DialogPreset> _modify;
        private readonly string _name;

        internal DialogBuilder(string name) { _name = name; }

        public DialogBuilder SetText(string text) { _dialog.Text = text; return this; }
        public DialogBuilder SetDialogLogic(IDialogLogic logic) { _dialog.Logic = logic; return this; }
        /// <summary>
        /// The isExitDialog argument is ignored in this stub and is not stored on the dialog,
        /// whereas SOD.Common uses it to mark a response that ends the conversation.
        /// </summary>
        public DialogBuilder AddResponse(string text, bool isExitDialog = false) { _dialog.Responses.Add(text); return this; }
        public DialogBuilder ModifyDialogOptions(Action<DialogPreset> modify) { _modify += modify; return this; }

        /// <summary>Makes the dialog's preset and adds it to what citizens can be asked.</summary>
        public CustomDialog CreateAndRegister()
        {
            _dialog.Preset = new DialogPreset { name = _name, msgID = _name };
            _modify?.Invoke(_dialog.Preset);
            SOD.Common.Lib.Dialogs.Registered.Add(_dialog);
            return _dialog;
        }
    }
}

namespace SOD.Common.Lib
{
    public static class SaveGame
    {
        public static event EventHandler<SaveGameArgs> OnBeforeNewGame;
        public static event EventHandler<SaveGameArgs> OnBeforeLoad;
        public static event EventHandler<SaveGameArgs> OnAfterLoad;
        public static event EventHandler<SaveGameArgs> OnBeforeSave;
        public static event EventHandler<SaveGameArgs> OnBeforeDelete;

        internal static void BeforeNewGame() => OnBeforeNewGame?.Invoke(null, new SaveGameArgs(null));
        internal static void BeforeLoad(SaveGameArgs e) => OnBeforeLoad?.Invoke(null, e);
        internal static void AfterLoad(SaveGameArgs e) => OnAfterLoad?.Invoke(null, e);
        internal static void BeforeSave(SaveGameArgs e) => OnBeforeSave?.Invoke(null, e);
        internal static void BeforeDelete(SaveGameArgs e) => OnBeforeDelete?.Invoke(null, e);

        /// <summary>A mod's file for this save, in a folder named after the save file.</summary>
        public static string GetSaveGameDataPath(SaveGameArgs args, string fileName)
        {
            var folder = Path.ChangeExtension(args.FilePath, ".data");
            Directory.CreateDirectory(folder);
            return Path.Combine(folder, fileName);
        }
    }

    public static class Dialogs
    {
        internal static readonly List<CustomDialog> Registered = new();

        public static DialogBuilder Builder(string dialogName) => new(dialogName);
    }

    public static class DdsStrings
    {
        public static void AddOrUpdate(string dictionary, string key, string value) => Strings.Set(dictionary, key, value);
    }
}
