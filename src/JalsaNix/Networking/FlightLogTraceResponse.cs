/*
 * Empty body type; a non-null instance only signals a successful trace post.
 */
namespace JalsaNix.Networking
{
    public class FlightLogTraceResponse
    {
    }
}
