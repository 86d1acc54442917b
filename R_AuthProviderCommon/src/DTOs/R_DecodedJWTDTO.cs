/*
 * Holds the deserialized JSON header and payload of a token, as R_AuthHelper.R_DecodeJWT returns
 * them.
 */
namespace R_AuthProviderCommon.DTOs
{
    public class R_DecodedJWTDTO
    {
        public object Header { get; }
        public object Payload { get; }

        public R_DecodedJWTDTO(object header, object payload)
        {
            Header = header;
            Payload = payload;
        }
    }
}
