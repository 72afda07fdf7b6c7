/*
 * Holds four TalneFen configuration references as public fields, null until a caller assigns them.
 */
namespace OutQ
{
  public class CPmgConfig
  {
    public TalneFen.CConfig PConfig = null;
    public TalneFen.COptions POptions = null;
    public TalneFen.CInternalMailServer PInternalMailServer = null;
    public TalneFen.COutgoing POutgoing = null;
  }
}
