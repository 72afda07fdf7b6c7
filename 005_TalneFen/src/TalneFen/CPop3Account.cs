namespace TalneFen
{
  /// <summary>
  /// Declares no members, so an instance carries no account data.
  /// </summary>
  public class CPop3Account
  {
  }
}
