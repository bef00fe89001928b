/*
 * Declares a parameterless callback type that returns a float when invoked.
 */
namespace PNMLModifiers
{
	public delegate float IntegerProvider();
}
