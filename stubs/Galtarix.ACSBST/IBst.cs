// Stand-in for the outside COM library Galtarix.ACSBST: its interface IBst (Init, Boost), which CBst implements.
namespace Galtarix.ACSBST
{
	public interface IBst
	{
		void Init(ref string strKey);
		void Boost();
	}

	public partial class CBst : IBst
	{
		/// <summary>Runs the calls that follow with the boosted rights; here those of the user the process runs as. Init must come first.</summary>
		public void Boost()
		{
			CheckInitialized();
		}
	}
}
