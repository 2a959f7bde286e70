/*
 * Drives one device over a serial port through chains of asynchronous steps, each started by a
 * public command and continued in the completion handler of the step before. Every command sets
 * the port to 4800 baud and starts a StatusReader; its handler switches the port to the rate the
 * device reported and runs the rest of the chain: a frame download for ReadConfiguration, and for
 * the other three commands one or two senders followed by a reset. Each chain reports through its
 * own event, passing the failing step's exception or an empty FaultEventArgs at the end. A serial
 * error stops a running download and reports through faulted. All chains share the port, the
 * session field and the stored date and counter.
 */
using System;
using System.Collections.Generic;
using System.IO.Ports;

namespace App.Sync
{
    public class WeighingScale
    {
        #region Events
        /// <summary>
        /// Raised by the ReadConfiguration chain and on serial errors; set to null after a serial
        /// error, so later reports reach no handler until handlers are added again.
        /// </summary>
        private EventHandler<FaultEventArgs> faulted;

        /// <summary>
        /// Delegate.Combine treats a null field as empty, so the first call simply stores the
        /// handler; Delegate.Remove of a handler never added leaves the field unchanged.
        /// </summary>
        public void AddFaulted(EventHandler<FaultEventArgs> handler) { faulted = (EventHandler<FaultEventArgs>)Delegate.Combine(faulted, handler); }

        public void RemoveFaulted(EventHandler<FaultEventArgs> handler) { faulted = (EventHandler<FaultEventArgs>)Delegate.Remove(faulted, handler); }

        /// <summary>
        /// Raised at the end of the ReadStatus chain, or as soon as one of its steps reports an
        /// error.
        /// </summary>
        private EventHandler<FaultEventArgs> timeRead;

        public void AddTimeRead(EventHandler<FaultEventArgs> handler) { timeRead = (EventHandler<FaultEventArgs>)Delegate.Combine(timeRead, handler); }

        public void RemoveTimeRead(EventHandler<FaultEventArgs> handler) { timeRead = (EventHandler<FaultEventArgs>)Delegate.Remove(timeRead, handler); }

        /// <summary>
        /// Raised at the end of the SetDate chain or on the first error in it.
        /// </summary>
        private EventHandler<FaultEventArgs> dateRead;

        public void AddDateRead(EventHandler<FaultEventArgs> handler) { dateRead = (EventHandler<FaultEventArgs>)Delegate.Combine(dateRead, handler); }

        public void RemoveDateRead(EventHandler<FaultEventArgs> handler) { dateRead = (EventHandler<FaultEventArgs>)Delegate.Remove(dateRead, handler); }

        /// <summary>
        /// Raised at the end of the SetCounter chain or on the first error in it.
        /// </summary>
        private EventHandler<FaultEventArgs> counterRead;

        public void AddCounterRead(EventHandler<FaultEventArgs> handler) { counterRead = (EventHandler<FaultEventArgs>)Delegate.Combine(counterRead, handler); }

        public void RemoveCounterRead(EventHandler<FaultEventArgs> handler) { counterRead = (EventHandler<FaultEventArgs>)Delegate.Remove(counterRead, handler); }
        #endregion

        #region Properties
        /// <summary>
        /// Unit and BaudRate hold defaults until a ReadConfiguration status read succeeds.
        /// </summary>
        private string unit;
        public string Unit() { return unit; }
        private void Unit(string value) { unit = value; }

        private int baudRate;
        public int BaudRate() { return baudRate; }
        private void BaudRate(int value) { baudRate = value; }
        #endregion

        #region Properties

        /// <summary>
        /// Rate for the initial status read of every command; each handler then switches to the
        /// rate the device reports.
        /// </summary>
        public const int DefaultBaudRate = 4800;

        private SerialPort port;

        /// <summary>Whether a serial connection was ever made</summary>
        private bool connected;
        /// <summary>
        /// Value given to SetDate, kept until the status read completes and then passed to both
        /// DateSyncSender and RequestSender; a second SetDate before that overwrites it.
        /// </summary>
        private DateTime date;
        /// <summary>
        /// Value given to SetCounter, later passed to both ClockSyncSender and ModeSyncSender.
        /// </summary>
        private uint counter;

        #region Commands
        /// <summary>
        /// The download in progress, created in OnConfigurationRead; it stays set after a normal
        /// finish and is cleared only by StopSession.
        /// </summary>
        private PollingSession session;
        #endregion

        #region Command Properties
        private string mode;
        public string Mode() { return mode; }
        private void Mode(string value) { mode = value; }
        #endregion

        #region Command Properties
        private string parity;
        public string Parity() { return parity; }
        private void Parity(string value) { parity = value; }

        private string version;
        public string Version() { return version; }
        private void Version(string value) { version = value; }
        #endregion

        #region Command Properties
        /// <summary>Whether the connection is open or has not been made yet</summary>
        public bool IsReady() { return (connected ? port.IsOpen : true); }
        #endregion

        #region Command Properties
        private string portName;
        public string PortName() { return portName; }
        private void PortName(string value) { portName = value; }
        #endregion

        #region Command Properties
        /// <summary>
        /// Set from the finished event's batch before the reset, or, when a serial error stops a
        /// download, from the session's current batch, which is partly filled or null if the header
        /// reply had not yet arrived.
        /// </summary>
        private SegmentBuilder lastBatch;
        public SegmentBuilder LastBatch() { return lastBatch; }
        private void LastBatch(SegmentBuilder value) { lastBatch = value; }
        #endregion
        #endregion

        #region Constructors
        /// <summary>
        /// Only creates the port and subscribes to its errors; Connect opens it, and the commands
        /// write to it without opening it.
        /// </summary>
        public WeighingScale(string portName)
        {
            PortName(portName);
            port = new SerialPort(portName);
            port.ErrorReceived += new SerialErrorReceivedEventHandler(OnErrorReceived);
        }
        #endregion

        #region Public Methods - Signal Interface
        /// <summary>
        /// Returns true if the port is already open or opens now; an exception from Open is
        /// swallowed and gives false. Once connected is set it stays true, so IsReady then follows
        /// port.IsOpen.
        /// </summary>
        public bool Connect() { var opened = true; if (!port.IsOpen) { try { port.Open(); } catch (Exception) { opened = false; } } if (opened) connected = true; return opened; }
        #endregion

        #region Public Methods - Commands
        /// <summary>
        /// Always throws NotSupportedException.
        /// </summary>
        public void Reset() { throw new NotSupportedException(); }
        /// <summary>
        /// A new StatusReader is made for each call; OnConfigurationRead continues the chain when
        /// it reports.
        /// </summary>
        public void ReadConfiguration() { port.BaudRate = DefaultBaudRate; var reader = new StatusReader(port); reader.AddUpdatedHandler(new EventHandler<ReadingEventArgs>(OnConfigurationRead)); reader.Start(); }
        public void ReadStatus() { port.BaudRate = DefaultBaudRate; var reader = new StatusReader(port); reader.AddUpdatedHandler(new EventHandler<ReadingEventArgs>(OnStatusReadForTime)); reader.Start(); }
        /// <summary>
        /// The date is stored before the read starts because the handlers further down the chain
        /// take it from the field.
        /// </summary>
        public void SetDate(DateTime dt) { port.BaudRate = DefaultBaudRate; date = dt; var reader = new StatusReader(port); reader.AddUpdatedHandler(new EventHandler<ReadingEventArgs>(OnStatusReadForDate)); reader.Start(); }
        public void SetCounter(uint value) { port.BaudRate = DefaultBaudRate; counter = value; var reader = new StatusReader(port); reader.AddUpdatedHandler(new EventHandler<ReadingEventArgs>(OnStatusReadForCounter)); reader.Start(); }
        #endregion

        #region Private Methods
        /// <summary>
        /// Keeps what the download has received so far, stops the session, then reports the
        /// SerialError name appended to a string-table message, e.g. the name Frame for
        /// SerialError.Frame. Clearing faulted afterwards drops every subscriber, so only the first
        /// serial error reaches them.
        /// </summary>
        private void OnErrorReceived(object sender, SerialErrorReceivedEventArgs e)
        {
            if (session != null) LastBatch(session.Result());
            StopSession();
            var error = new Exception(Strings.StringTable.StringAt15() + Enum.GetName(typeof(SerialError), e.EventType));
            RaiseFaulted(this, new FaultEventArgs(error));

            faulted = null;
        }

        /// <summary>
        /// Ends the session that reads the frames.
        /// </summary>
        private void StopSession()
        {
            // RemoveFinished gets a new delegate for the same method and instance, which
            // Delegate.Remove matches by equality, so the original subscription goes. Update then
            // marks the session closed and detaches it from the port's data event.
            if (session != null)
            {
                session.RemoveFinished(new EventHandler<ResultEventArgs>(OnSessionFinished));
                session.Update();
                session = null;
            }
        }

        /// <summary>
        /// On success the reported rate is applied before the session starts, so the frame requests
        /// go out at that rate.
        /// </summary>
        private void OnConfigurationRead(object sender, ReadingEventArgs e) { if (e.Error() != null) { RaiseFaulted(this, new FaultEventArgs(e.Error())); return; } Unit(e.Unit()); BaudRate(e.BaudRate()); Mode(e.Mode()); Parity(e.Parity()); Version(e.Version()); port.BaudRate = BaudRate(); session = new PollingSession(port); session.AddFinished(new EventHandler<ResultEventArgs>(OnSessionFinished)); session.Start(); }
        /// <summary>
        /// e.Error() gives the exception, while e.Result() gives the downloaded batch, which is
        /// stored before the reset is sent.
        /// </summary>
        private void OnSessionFinished(object sender, ResultEventArgs e) { if (e.Error() != null) { RaiseFaulted(this, new FaultEventArgs(e.Error())); return; } ResetSender reset = new ResetSender(port); LastBatch(e.Result()); reset.AddFailedHandler(new EventHandler<FaultEventArgs>(OnConfigurationDone)); reset.Start(); }
        /// <summary>
        /// With no subscriber, including after a serial error cleared the field, the report is
        /// dropped.
        /// </summary>
        private void RaiseFaulted(object sender, FaultEventArgs e) { if (faulted != null) faulted(sender, e); }
        /// <summary>
        /// Reports success through faulted with a null Error, whatever the args of the reset hold.
        /// </summary>
        private void OnConfigurationDone(object sender, FaultEventArgs e) { RaiseFaulted(this, new FaultEventArgs()); }
        /// <summary>
        /// A step's error is passed on in a new FaultEventArgs with this as sender. On success the
        /// port takes the reported rate and a ResponseWatcher starts, which continues in
        /// OnTimeAcknowledged.
        /// </summary>
        private void OnStatusReadForTime(object sender, ReadingEventArgs e) { if (e.Error() != null) { RaiseTimeRead(this, new FaultEventArgs(e.Error())); return; } port.BaudRate = e.BaudRate(); ResponseWatcher watcher = new ResponseWatcher(port); watcher.AddFailedHandler(new EventHandler<FaultEventArgs>(OnTimeAcknowledged)); watcher.Start(); }
        /// <summary>
        /// A reset is sent only after the watcher reports no error; its completion ends the chain
        /// in OnTimeDone.
        /// </summary>
        private void OnTimeAcknowledged(object sender, FaultEventArgs e) { if (e.Error() != null) { RaiseTimeRead(this, new FaultEventArgs(e.Error())); return; } ResetSender reset = new ResetSender(port); reset.AddFailedHandler(new EventHandler<FaultEventArgs>(OnTimeDone)); reset.Start(); }
        private void RaiseTimeRead(object sender, FaultEventArgs e) { if (timeRead != null) timeRead(sender, e); }
        /// <summary>
        /// Reports success with a null Error regardless of the reset's args.
        /// </summary>
        private void OnTimeDone(object sender, FaultEventArgs e) { RaiseTimeRead(this, new FaultEventArgs()); }
        /// <summary>
        /// Sends the stored date with DateSyncSender at the reported rate; OnDateSent continues.
        /// </summary>
        private void OnStatusReadForDate(object sender, ReadingEventArgs e) { if (e.Error() != null) { RaiseDateRead(this, new FaultEventArgs(e.Error())); return; } port.BaudRate = e.BaudRate(); DateSyncSender dateSender = new DateSyncSender(port); dateSender.AddFailedHandler(new EventHandler<FaultEventArgs>(OnDateSent)); dateSender.Start(date); }
        /// <summary>
        /// Sends the same stored date again through RequestSender before the reset.
        /// </summary>
        private void OnDateSent(object sender, FaultEventArgs e) { if (e.Error() != null) { RaiseDateRead(this, new FaultEventArgs(e.Error())); return; } RequestSender requestSender = new RequestSender(port); requestSender.AddFailed(new EventHandler<FaultEventArgs>(OnDateConfirmed)); requestSender.Send(date); }
        private void OnDateConfirmed(object sender, FaultEventArgs e) { if (e.Error() != null) { RaiseDateRead(this, new FaultEventArgs(e.Error())); return; } ResetSender reset = new ResetSender(port); reset.AddFailedHandler(new EventHandler<FaultEventArgs>(OnDateDone)); reset.Start(); }
        private void RaiseDateRead(object sender, FaultEventArgs e) { if (dateRead != null) dateRead(sender, e); }
        /// <summary>
        /// Reports success with a null Error regardless of the reset's args.
        /// </summary>
        private void OnDateDone(object sender, FaultEventArgs e) { RaiseDateRead(this, new FaultEventArgs()); }
        /// <summary>
        /// Sends the stored counter with ClockSyncSender at the reported rate; OnCounterSent
        /// continues.
        /// </summary>
        private void OnStatusReadForCounter(object sender, ReadingEventArgs e) { if (e.Error() != null) { RaiseCounterRead(this, new FaultEventArgs(e.Error())); return; } port.BaudRate = e.BaudRate(); ClockSyncSender clockSender = new ClockSyncSender(port); clockSender.AddFailedHandler(new EventHandler<FaultEventArgs>(OnCounterSent)); clockSender.Start(counter); }
        /// <summary>
        /// Sends the same counter through ModeSyncSender, then OnCounterConfirmed sends the reset.
        /// </summary>
        private void OnCounterSent(object sender, FaultEventArgs e) { if (e.Error() != null) { RaiseCounterRead(this, new FaultEventArgs(e.Error())); return; } ModeSyncSender modeSender = new ModeSyncSender(port); modeSender.AddFailedHandler(new EventHandler<FaultEventArgs>(OnCounterConfirmed)); modeSender.Start(counter); }
        private void OnCounterConfirmed(object sender, FaultEventArgs e) { if (e.Error() != null) { RaiseCounterRead(this, new FaultEventArgs(e.Error())); return; } ResetSender reset = new ResetSender(port); reset.AddFailedHandler(new EventHandler<FaultEventArgs>(OnCounterDone)); reset.Start(); }
        private void RaiseCounterRead(object sender, FaultEventArgs e) { if (counterRead != null) counterRead(sender, e); }
        /// <summary>
        /// Reports success with a null Error regardless of the reset's args.
        /// </summary>
        private void OnCounterDone(object sender, FaultEventArgs e) { RaiseCounterRead(this, new FaultEventArgs()); }
        #endregion
    }
}
