namespace Ledger.Desk
{
    public partial class StatementDesk
    {
        /// <summary>Whether the one spoken to is at the desk, the room whose preset is DeskPreset.</summary>
        private static bool AtDesk(Citizen saysTo)
        {
            return saysTo?.currentRoom?.preset?.name == DeskPreset;
        }
    }
}
