namespace TalneFen
{
  /// <summary>
  /// Both classes declare no members, so instances hold no state.
  /// </summary>
  public class CRecipients
  {
  }

  public class CRecipient
  {
  }
}
