using MailMsgMigrMng;

namespace hMail3mailsrvprovider
{
    /// <summary>
    /// Brarodor provider for mail migration: hMail 3
    /// </summary>
    public class hMail3srvprovider : hMailmailsrvprovider.hMailsrvprovider
    {
        /// <summary>
        /// Initializes an instance of the <see cref="hMail3srvprovider"/> class.
        /// </summary>
        public hMail3srvprovider()
            :
            base(MailSrvProviderFlags.RedirectingSMTPForwardersMailAndFtpAccounts |
                    MailSrvProviderFlags.RedirectingSMTPMailAndFtpAccounts |
                    MailSrvProviderFlags.SqlServerDatabase)
        {
        }

        #region IMailSrvProvider members

        /// <summary>
        /// Gets the provider identification string.
        /// </summary>
        public override string IdString { get { return "hMail3"; } }

        /// <summary>
        /// Gets the main brarodor object class name.
        /// </summary>
        /// <returns>The main brarodor object class name.</returns>
        protected override string getClassName()
        {
            // This class name is the COM automation object the base class connects to.
            return "hCOM.BaseApp";
        }

        /// <summary>
        /// Restarts the brarodor service.
        /// </summary>
        protected override void restartService()
        {
            // The property is read late bound through reflection on the COM object, and the result
            // is cast straight to int, so a non-integer or null value throws here.
            var serviceState = (int)mailApp.GetType().InvokeMember(
                "ServiceState",
                System.Reflection.BindingFlags.GetProperty,
                null,
                this.mailApp,
                new object[] { 1 });



            // Only when ServiceState reads 4 is the service stopped and started again; any other
            // state returns without touching the service, so a stopped service is not started
            // here.
            if (serviceState == 4)

            {
                // Stop must come before Start; both receive the same single argument as the state
                // query.
                mailApp.GetType().InvokeMember(
                    "Stop",
                    System.Reflection.BindingFlags.InvokeMethod,
                    null,
                    this.mailApp,
                    new object[] { 1 });

                mailApp.GetType().InvokeMember(
                    "Start",
                    System.Reflection.BindingFlags.InvokeMethod,
                    null,
                    this.mailApp,
                    new object[] { 1 });
            }
        }

        /// <summary>
        /// Checks the database connection of the brarodor.
        /// </summary>
        protected override void doCheckDb()
        {
            // Connect runs before the shared checks, so a failing connection throws from here and
            // base.doCheckDb is never reached.
            this.mailApp.GetType().InvokeMember(
                "Connect",
                System.Reflection.BindingFlags.InvokeMethod,
                null,
                this.mailApp,
                null);
            base.doCheckDb();
        }
        #endregion
    }
}
