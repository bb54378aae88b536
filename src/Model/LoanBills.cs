/*
 * Presents each game loan that is still owed as an IBill, which Bank.AllBills lists beside the
 * bills mods register. Current walks GameplayController.debt on each call and yields a Bill that
 * holds only the company id. Payee, DueAt, AmountDue, Status and Pay look the loan and company up
 * again through DebtOf and CompanyOf. A bill read later therefore shows the debt as it stands
 * then, and reads as paid, zero or due at 0 once the loan is gone.
 */
using System;
using System.Collections.Generic;

namespace Ledger.Model;

/// <summary>
/// The vanilla loans, viewed as bills. The game keeps them in
/// GameplayController.debt, so new ones appear here without any work: nothing
/// is listed in advance. Paying ahead of schedule reuses the game's own
/// debt payment.
/// </summary>
internal static class LoanBills
{
    internal static IEnumerable<IBill> Current()
    {
        var loans = GameplayController.Instance?.debt;
        if (loans is null) yield break;

        foreach (var loan in loans)
        {
            // Null loans and loans with nothing left to repay are skipped.
            if (loan is null || loan.debt <= 0) continue;
            yield return new Bill(loan.companyID);
        }
    }

    private sealed class Bill : IBill
    {
        private readonly int _company;

        public Bill(int company) { _company = company; }

        public string Id => $"vanilla.loan.{_company}";
        public string Payee => CompanyOf(_company)?.name ?? "Loan shark";
        public string Title => "Loan repayment";
        public string AccountId => null; // the main account
        public float DueAt => DebtOf(_company)?.nextPaymentDueBy ?? 0f;

        public int AmountDue
        {
            get
            {
                var loan = DebtOf(_company);
                // A loan with no set instalment is due in full. An instalment larger than the
                // remaining debt is capped, so payments of 300 against a debt of 200 gives 200.
                return loan is null ? 0 : Math.Min(loan.payments > 0 ? loan.payments : loan.debt, loan.debt);
            }
        }

        public BillStatus Status
        {
            get
            {
                var loan = DebtOf(_company);
                if (loan is null || loan.debt <= 0) return BillStatus.Paid;
                var now = SessionData.Instance.gameTime;
                if (now > loan.nextPaymentDueBy) return BillStatus.Overdue;
                // With the due time at 100 and now at 90, 10 is left, which is under 24, so the
                // bill is Due. Once now passes 100 it is Overdue.
                return loan.nextPaymentDueBy - now < 24f ? BillStatus.Due : BillStatus.Upcoming;
            }
        }

        public bool Pay()
        {
            var loan = DebtOf(_company);
            var company = CompanyOf(_company);
            // Paying is refused when the main balance cannot cover AmountDue.
            if (loan is null || company is null || Bank.Balance < AmountDue) return false;

            var was = loan.nextPaymentDueBy;
            GameplayController.Instance.DebtPayment(company);
            Plugin.Debug($"[ledger] paid loan to {company.name} early: due {was:F2} → {DebtOf(_company)?.nextPaymentDueBy ?? -1f:F2}");
            return true;
        }
    }

    private static Company CompanyOf(int id)
    {
        var list = CityData.Instance?.companyDirectory;
        if (list is null) return null;
        foreach (var c in list) if (c is not null && c.companyID == id) return c;
        return null;
    }

    private static GameplayController.LoanDebt DebtOf(int companyId)
    {
        var loans = GameplayController.Instance?.debt;
        if (loans is null) return null;
        foreach (var d in loans) if (d is not null && d.companyID == companyId) return d;
        return null;
    }
}
