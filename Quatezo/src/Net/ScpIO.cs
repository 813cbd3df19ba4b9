using System.Runtime.CompilerServices;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Net.Sockets;
using Quatezo.IO;
using System.Security.Permissions;
using System.Security.Cryptography.X509Certificates;

namespace Quatezo.Net
{
    partial class Scp
    {
        #region “IRemoteFileSystem” Members

        RemoteServerOs IRemoteFileSystem.ServerOs
        {
            get { return RemoteServerOs.Auto; }
            set { }
        }

        #endregion
        #region Events

        #region StateChanged

        /// <summary>Occurs when the state of the Scp object is changed.</summary>
        /// <remarks>See <see cref="RemoteFileSystemStateChangedEventHandler"/> for more details.</remarks>
        [Description("Occurs when the state of the Scp object is changed.")]
        public event RemoteFileSystemStateChangedEventHandler StateChanged;
        /// <summary>
        /// Raises the <see cref="StateChanged"/> event.
        /// </summary>
        /// <param name="e">A <see cref="RemoteFileSystemStateChangedEventArgs"/> object.</param>
        protected virtual void OnStateChanged(RemoteFileSystemStateChangedEventArgs e)
        {
            RemoteFileSystemStateChangedEventHandler ev = StateChanged;
            if (ev != null)
                ev(this, e);
        }
        #endregion
        #region Banner

        /// <summary>Occurs when a banner message is received from the server.</summary>
        [Description("Occurs when a banner message is received from the server.")]
        public event BannerEventHandler Banner;
        /// <summary>
        /// Raises the <see cref="Banner"/> event.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">A <see cref="BannerEventArgs"/> object.</param>
        protected virtual void OnBanner(object sender, BannerEventArgs e)
        {
            if (Banner != null)
                Banner(this, e);
        }
        #endregion
        #region HostKeyVerifying

        /// <summary>Occurs when a fingerprint is received from the server and needs to be validated.</summary>
        [Description("Occurs when a fingerprint is received from the server and needs to be validated.")]
        public event HostKeyVerifyingEventHandler HostKeyVerifying;
        /// <summary>
        /// Raises the <see cref="HostKeyVerifying"/> event.
        /// </summary>   
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">A <see cref="HostKeyVerifyingEventArgs"/> object that contains the event data.</param>
        protected virtual void OnHostKeyVerifying(object sender, HostKeyVerifyingEventArgs e)
        {
            if (HostKeyVerifying != null)
                HostKeyVerifying(this, e);
            else
                e.Accept = true;
        }
        #endregion
        #region PasswordChangeRequest

        /// <summary>Occurs when user's password need to be changed.</summary>
        [Description("Occurs when user's password need to be changed.")]
        public event PasswordChangeRequestEventHandler PasswordChangeRequest;
        /// <summary>
        /// Raises the <see cref="PasswordChangeRequest"/> event.
        /// </summary>   
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">A <see cref="PasswordChangeRequestEventArgs"/> object that contains the event data.</param>
        protected virtual void OnPasswordChangeRequest(object sender, PasswordChangeRequestEventArgs e)
        {
            if (PasswordChangeRequest != null)
                PasswordChangeRequest(this, e);
        }
        #endregion
        #region CommandResponse

        /// <summary>Occurs when a command is sent to the server.</summary>
        /// <remarks>See <see cref="CommandResponseEventHandler"/> for more details.</remarks>
        [Description("Occurs when a command is sent to the server.")]
        public event CommandResponseEventHandler CommandResponse;
        /// <summary>
        /// Raises the <see cref="CommandResponse"/> event.
        /// </summary>
        /// <param name="e">A <see cref="CommandResponseEventArgs"/> object.</param>
        protected virtual void OnCommandResponse(CommandResponseEventArgs e)
        {
            CommandResponseEventHandler ev = CommandResponse;
            if (ev != null)
                ev(this, e);
        }
        #endregion

        #endregion
    }
}
