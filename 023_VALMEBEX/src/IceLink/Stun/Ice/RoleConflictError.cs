/*
 * Represents the error for a STUN 487 Role Conflict response and keeps the CONTROLLED and
 * CONTROLLING attributes the response carried. The constructor fixes the error code, and
 * GetDescription builds the text from the code, the message and a fixed sentence.
 */
using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Ice
{
    /// <summary>
    /// 487 Role Conflict (ICE 7.3.1.1), with the tie-breaker attributes of the response.
    /// </summary>
    [ComVisible(true)]
    public class RoleConflictError : Error
    {
        public ControlledAttribute Controlled { get; private set; }

        public ControllingAttribute Controlling { get; private set; }

        public override string GetDescription()
        {
            var code = Code.ToString();
            // A null message is replaced in the Message property itself, so after the first call
            // the default text stays set.
            if (Message == null)
            {
                Message = "Server responded with 487 Role Conflict.";
            }
            return code + " " + Message.Trim() + " Both agents claimed the same ICE role.";
        }

        public RoleConflictError(string message, ControlledAttribute controlled, ControllingAttribute controlling)
            : base(VALMEBEX.IceLink.ErrorCode.StunIceRoleConflict, message)
        {
            Controlled = controlled;
            Controlling = controlling;
        }
    }
}
