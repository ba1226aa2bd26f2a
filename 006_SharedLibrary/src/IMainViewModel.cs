/*
 * Requires implementers to expose an integer ID through a getter.
 */
namespace SharedLibrary
{
    public interface IMainViewModel
    {
        int ID { get; }
    }
}
