using System;
using System.Runtime.Serialization;
using System.Security.Permissions;

namespace DriverTransport
{
    [Serializable()]
    public partial class DriverCommunicationException : Exception, ISerializable
    {
        int _hresult;

        /// <summary>
        /// An Exception thrown when Driver and DLL/App communication fail.
        /// </summary>
        /// <param name="hresult">HRESULT of the failure</param>
        public DriverCommunicationException(int hresult)
        {
            _hresult = hresult;
        }

        public DriverCommunicationException(int hresult, string message)
            : base(message)
        {
            _hresult = hresult;
        }

        /// <summary>
        /// returns the HRESULT of the failure.
        /// </summary>
        public int HResult
        {
            get
            {
                return _hresult;
            }
        }

        [SecurityPermission(SecurityAction.LinkDemand, Flags = SecurityPermissionFlag.SerializationFormatter)]
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);

            info.AddValue("_hresult", _hresult);
        }
    }
}
