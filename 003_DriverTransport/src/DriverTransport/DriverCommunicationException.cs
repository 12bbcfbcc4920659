using System;
using System.Runtime.Serialization;
using System.Security.Permissions;

namespace DriverTransport
{
    [Serializable]
    public partial class DriverCommunicationException : Exception, ISerializable
    {
        int _hresult;

        public DriverCommunicationException(int hresult)
            : base()
        {
            _hresult = hresult;
        }

        public DriverCommunicationException(int hresult, string message)
            : base(message)
        {
            _hresult = hresult;
        }

        public int HResult { get { return _hresult; } }

        [SecurityPermission(SecurityAction.LinkDemand, Flags = SecurityPermissionFlag.SerializationFormatter)]
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);

            info.AddValue("hresult", _hresult);
        }
    }
}
