/*
 * Message data pairing a deployable application with the install action to carry out.
 */
using System;


using SELVEREN.MobileBridge;

namespace SELVEREN.Aspect.Desktop.Messages
{
    public class MobileInstallPayload
    {
        public DeployableApplication ApplicationToDeply { get; set; }
        public MobileInstallAction Action { get; set; }
    }
}
