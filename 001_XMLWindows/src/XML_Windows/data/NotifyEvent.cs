/*
 * Callback type that delivers a text notification to a subscriber.
 */
namespace XML_Windows.data
{
    public delegate void NotifyEvent(string notification);
}
