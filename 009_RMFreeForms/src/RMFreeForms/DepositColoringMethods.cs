/*
 * Records pairing a deposit with optional field-and-legend color choices for blocks, right and
 * left.
 */
using RMFreeCore.Models;
namespace RMFreeForms;
public sealed record DepositColorChoice(string Field="",string Legend="");
public sealed record DepositColorOptions(RecMinDepositReference Deposit,DepositColorChoice? Blocks=null,DepositColorChoice? Right=null,DepositColorChoice? Left=null);
