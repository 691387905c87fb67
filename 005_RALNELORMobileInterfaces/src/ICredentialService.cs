/*
 * Declares caching and clearing of login credentials and a per-app-version onboarding check;
 * CacheLoginCredentials returns the service so calls can be chained.
 */
namespace RALNELOR.Mobile.Interfaces
{
    public interface ICredentialService
    {
        MobileAuth CachedCredentials() ;
        void ClearCachedCredentials() ;
        bool isShowOnBoarding(string appVersion) ;
        void OnBoardingShown(string appVersion);
        ICredentialService CacheLoginCredentials(MobileAuth credentials) ;
    }
}
