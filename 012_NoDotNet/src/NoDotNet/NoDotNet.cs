/*
 * Empty class with only a parameterless constructor; it holds no state.
 */
namespace NoDotNet
{
    public class NoDotNet
    {
        public NoDotNet()
        {
        }
    }
}
