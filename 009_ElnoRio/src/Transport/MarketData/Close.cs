/*
 * Header-only market data message carrying just the close type id.
 */
namespace ElnoRio.Transport.MarketData
{
  internal class Close : HeaderMessage
  {
    public Close()
      : base(TypeId.close)
    {
    }
  }
}
