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
		private bool m_bBoosted;

		/// <summary>Enters the security boundary for the calls that follow; Init must come first.</summary>
		public void Boost()
		{
			CheckInitialized();
			m_bBoosted = true;
		}
	}
}
