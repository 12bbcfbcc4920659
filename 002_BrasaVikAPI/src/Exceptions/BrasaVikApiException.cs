/*
 * Exception the API throws for service errors; both constructors pass their arguments straight to
 * Exception.
 */
using System;

namespace BrasaVik.API.Exceptions
{
    public class BrasaVikApiException : Exception
    {
        public BrasaVikApiException(String message) : base(message)
        {
        }

        public BrasaVikApiException(String message, Exception innerException) : base(message, innerException)
        {
        }
    }
}
