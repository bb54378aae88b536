namespace Ledger.Model;

/// <summary>
/// Something the player owes on a schedule: a registered bill of another mod, or a vanilla loan.
/// </summary>
public interface IBill
{
    string Id { get; }
    string Payee { get; }
    string Title { get; }
    /// <summary>The account the money comes from; null for the main account.</summary>
    string AccountId { get; }
    /// <summary>In-game hours.</summary>
    float DueAt { get; }
    int AmountDue { get; }
    BillStatus Status { get; }
    /// <summary>Pays what is due now; false when it could not be paid.</summary>
    bool Pay();
}

public enum BillStatus { Paid, Due, Overdue, Upcoming }
