using System;
using System.Collections.Generic;
using System.IO.Ports;
using System.Timers;

namespace App.Sync
{
    /// <summary>
    /// One request and its reply on the port. The reader listens from the request until a whole
    /// frame has come or the time is up, then stops listening before it reports, once, so that the
    /// next step may use the port from inside the report.
    /// </summary>
    public abstract class ReplyReader : IUpdatable
    {
        private readonly SerialPort port;
        private readonly List<byte> received = new List<byte>();
        private readonly object gate = new object();
        private Timer timer;
        private byte code;
        private bool closed;

        protected ReplyReader(SerialPort serial) { port = serial; }

        protected abstract void OnReply(byte[] body);

        protected abstract void OnFailure(Exception error);

        protected void Transmit(byte[] request, int timeout = 2000)
        {
            code = request[FrameLayout.CodeOffset];
            port.DiscardInBuffer();
            port.DataReceived += OnDataReceived;
            timer = new Timer(timeout) { AutoReset = false };
            timer.Elapsed += OnTimeout;
            port.Write(request, 0, request.Length);
            timer.Start();
        }

        public void Update() { Close(); }

        /// <summary>True for the one caller that finishes the reader.</summary>
        private bool Close()
        {
            lock (gate)
            {
                if (closed)
                    return false;
                closed = true;
            }
            if (timer != null)
                timer.Stop();
            port.DataReceived -= OnDataReceived;
            return true;
        }

        private void OnTimeout(object sender, ElapsedEventArgs e)
        {
            if (Close())
                OnFailure(new Exception(string.Format(Strings.StringTable.StringAt21(), code)));
        }

        private void OnDataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            byte[] frame;
            lock (gate)
            {
                if (closed)
                    return;
                var data = new byte[port.BytesToRead];
                new FrameCodec().ReadExactly(port, data);
                received.AddRange(data);
                int start = received.IndexOf(FrameLayout.StartByte);
                received.RemoveRange(0, start < 0 ? received.Count : start);
                if (received.Count < FrameLayout.PrefixSize || received.Count < FrameLayout.PrefixSize + FrameCodec.BodyLength(received.ToArray()) + FrameLayout.SuffixSize)
                    return;
                frame = received.ToArray();
            }
            if (!Close())
                return;
            if (!new FrameCodec().IsValidFrame(frame) || frame[FrameLayout.CodeOffset] != code)
                OnFailure(new Exception(string.Format(Strings.StringTable.StringAt22(), code)));
            else if (frame[FrameLayout.StatusOffset] != 0)
                OnFailure(new Exception(string.Format(Strings.StringTable.StringAt23(), code, frame[FrameLayout.StatusOffset])));
            else
                OnReply(FrameCodec.Body(frame));
        }
    }

    /// <summary>A request whose outcome is all that counts: a null error is success.</summary>
    public abstract class CommandSender : ReplyReader
    {
        private EventHandler<FaultEventArgs> failed;

        protected CommandSender(SerialPort serial) : base(serial) { }

        public void AddFailedHandler(EventHandler<FaultEventArgs> handler) { failed = (EventHandler<FaultEventArgs>)Delegate.Combine(failed, handler); }

        protected override void OnReply(byte[] body) { Raise(new FaultEventArgs()); }

        protected override void OnFailure(Exception error) { Raise(new FaultEventArgs(error)); }

        private void Raise(FaultEventArgs e) { if (failed != null) failed(this, e); }
    }

    /// <summary>Ends every sequence; the device goes back to DefaultBaudRate.</summary>
    public class ResetSender : CommandSender
    {
        public ResetSender(SerialPort serial) : base(serial) { }
        public void Start() { Transmit(new CommandBuilder().BuildResetCommand()); }
    }

    /// <summary>Erases the device's recordings and waits for the device's response, which comes when it is done.</summary>
    public class ResponseWatcher : CommandSender
    {
        public ResponseWatcher(SerialPort serial) : base(serial) { }
        public void Start() { Transmit(new CommandBuilder().BuildEraseCommand(), 30000); }
    }

    /// <summary>Sends the date part of the device's clock.</summary>
    public class DateSyncSender : CommandSender
    {
        public DateSyncSender(SerialPort serial) : base(serial) { }
        public void Start(DateTime date) { Transmit(new CommandBuilder().BuildDateCommand(date)); }
    }

    /// <summary>Sends the time of day of the device's clock.</summary>
    public class RequestSender : CommandSender
    {
        public RequestSender(SerialPort serial) : base(serial) { }
        public void AddFailed(EventHandler<FaultEventArgs> handler) { AddFailedHandler(handler); }
        public void Send(DateTime time) { Transmit(new CommandBuilder().BuildTimeCommand(time)); }
    }

    /// <summary>Sends the counter.</summary>
    public class ClockSyncSender : CommandSender
    {
        public ClockSyncSender(SerialPort serial) : base(serial) { }
        public void Start(uint value) { Transmit(new CommandBuilder().BuildCounterCommand(CommandBuilder.Counter, value)); }
    }

    /// <summary>Sends the counter again; the device applies it when both match.</summary>
    public class ModeSyncSender : CommandSender
    {
        public ModeSyncSender(SerialPort serial) : base(serial) { }
        public void Start(uint value) { Transmit(new CommandBuilder().BuildCounterCommand(CommandBuilder.CounterCheck, value)); }
    }

    /// <summary>
    /// Reads the device's status: its baud rate, then five 8-byte texts (state, model, framing,
    /// firmware, serial number), reported in ReadingEventArgs' order.
    /// </summary>
    public class StatusReader : ReplyReader
    {
        private const int TextSize = 8;
        private EventHandler<ReadingEventArgs> updated;

        public StatusReader(SerialPort serial) : base(serial) { }

        public void AddUpdatedHandler(EventHandler<ReadingEventArgs> handler) { updated = (EventHandler<ReadingEventArgs>)Delegate.Combine(updated, handler); }

        public void Start() { Transmit(new CommandBuilder().BuildStatusCommand()); }

        protected override void OnReply(byte[] body)
        {
            int rate = body.Length < 4 + 5 * TextSize ? 0 : body[0] << 24 | body[1] << 16 | body[2] << 8 | body[3];
            if (rate <= 0)
            {
                OnFailure(new Exception(Strings.StringTable.StringAt24()));
                return;
            }
            Func<int, string> text = i => System.Text.Encoding.ASCII.GetString(body, 4 + i * TextSize, TextSize).TrimEnd('\0');
            Raise(new ReadingEventArgs(text(0), text(1), rate, text(2), text(3), text(4)));
        }

        protected override void OnFailure(Exception error) { Raise(new ReadingEventArgs(error)); }

        private void Raise(ReadingEventArgs e) { if (updated != null) updated(this, e); }
    }
}
