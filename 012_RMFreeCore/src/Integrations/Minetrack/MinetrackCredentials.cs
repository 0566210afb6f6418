/*
 * Holds the email and password that MinetrackClient posts to get its bearer token.
 */
namespace RMFreeCore.Integrations.Minetrack;

public sealed record MinetrackCredentials(string Email, string Password);
