/*
 * Callback contract invoked when power goes down and comes back up.
 */
namespace CALNORA.RS.Calravel.Framework.Platform
{
	public interface IPowerNotify
	{
		void OnPowerDown() ;
		void OnPowerUp() ;
	}
}
