using System.Reflection;
using GARVAREN.Soraco;

namespace GARVAREN
{
    /// <summary>
    /// Base of an application's licence check through the QLM licence library. The application's
    /// GetTheLicense asks once and caches the answer in LicenseRetrieved; ReleaseLicense gives the
    /// licence back, and the next check asks the library again. ErrMsg holds the library's reason
    /// for a refusal.
    /// </summary>
    public abstract class QlmLicensor
    {
        private bool released = false;

        protected abstract string LicFile { get; }
        protected abstract ProductDefinition ProdDef { get; }
        protected abstract string AppName { get; }

        /// <summary>Nothing until the library has answered; then its answer.</summary>
        protected bool? LicenseRetrieved { get; set; }

        protected string ErrMsg { get; set; } = "";

        /// <summary>Clears the cached answer once the licence has been released.</summary>
        protected void PossiblyResetLicenseRetrieved()
        {
            if (released)
            {
                LicenseRetrieved = null;
                released = false;
            }
        }

        /// <summary>Asks the licence library unless an answer is cached; the application supplies it.</summary>
        public abstract bool GetTheLicense();

        /// <summary>Gives a retrieved licence back; a licence not retrieved is left alone.</summary>
        public void ReleaseLicense()
        {
            SharedCode.Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), AppName);
            if (LicenseRetrieved == true)
            {
                released = true;
            }
            SharedCode.Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), released.ToString());
        }
    }
}
