/*
 * Holds one audit result, locating a problem by hole, table, row and interval.
 */
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Factory
{
    public sealed record SondeoAuditFinding(string Severity,string Code,int HoleId,string Hole,string Table,int Row,int? Related,double? From,double? To,bool Repairable=false);
}
