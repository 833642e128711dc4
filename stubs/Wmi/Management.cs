// Stand-in for System.Management's event watching, which throws NotImplementedException on
// Mono: only the members the service calls. Watchers on GARNELIA_EVENT get the device's
// hotkey presses.
namespace System.Management
{
    public class ManagementScope
    {
        public ManagementScope(string path) { }
    }

    public class EventQuery
    {
        public string QueryString { get; set; }
    }

    public class EventArrivedEventArgs : EventArgs
    {
    }

    public delegate void EventArrivedEventHandler(object sender, EventArrivedEventArgs e);

    public class ManagementEventWatcher
    {
        private readonly EventQuery query;

        public ManagementEventWatcher() { }

        public ManagementEventWatcher(ManagementScope scope, EventQuery query) { this.query = query; }

        public event EventArrivedEventHandler EventArrived;

        public void Start()
        {
            if (query != null && string.Equals(query.QueryString, "select * from GARNELIA_EVENT", StringComparison.OrdinalIgnoreCase))
                Garnelia.Device.Watch(this);
        }

        internal void Raise()
        {
            EventArrivedEventHandler handler = EventArrived;
            if (handler != null)
                handler(this, new EventArrivedEventArgs());
        }
    }
}
