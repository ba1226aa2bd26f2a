/*
 * Pairs a Tick with its exchange and symbol names, kept as public fields set by the constructor.
 */
namespace SharedLibrary
{
    public class DbTick
    {
        public string exchangeName;
        public string symbolName;
        public Tick tick;

        public DbTick(string _exchangeName, string _symbolName, Tick _tick)
        {
            exchangeName = _exchangeName;
            symbolName = _symbolName;
            tick = _tick;
        }
    }
}
