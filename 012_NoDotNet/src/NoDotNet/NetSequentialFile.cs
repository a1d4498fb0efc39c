/*
 * Empty class: only a parameterless constructor, with no state or behaviour.
 */
namespace NoDotNet
{
	public class NetSequentialFile
	{
        public NetSequentialFile()
        {
        }
	}
}
