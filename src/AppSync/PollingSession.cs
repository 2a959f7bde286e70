using System;
using System.Collections.Generic;
using System.IO.Ports;
using System.Linq;
using System.Timers;
using System.Globalization;

namespace App.Sync
{
    /// <summary>Reads the frames stored in the device</summary>
    public class PollingSession : IUpdatable
    {
        #region Enums
        /// <summary>
        /// Idle is never assigned here, and a timeout while in it ends the session with a failure.
        /// </summary>
        private enum ReadState { Idle, AwaitingHeader, AwaitingBody }
        #endregion

        #region Events
        private EventHandler<ResultEventArgs> finished;

        public void AddFinished(EventHandler<ResultEventArgs> handler) { finished = (EventHandler<ResultEventArgs>)Delegate.Combine(finished, handler); }
        public void RemoveFinished(EventHandler<ResultEventArgs> handler) { finished = (EventHandler<ResultEventArgs>)Delegate.Remove(finished, handler); }
        #endregion

        #region Properties
                    
        private SerialPort port;
        /// <summary>
        /// Body length announced in the first chunk of a frame, excluding prefix and suffix.
        /// </summary>
        private int expectedLength;  

        private int frameIndex;                    	
        public SegmentBuilder Result()
        {
            return result;
        }
        private SegmentBuilder result;

        private void Result(SegmentBuilder value)
        {
            result = value;
        }

        /// <summary>The bytes of a received frame</summary>
        private List<byte> buffer = new List<byte>();

        /// <summary>The identifying byte sequence in the header</summary>
        private byte[] headerMarker = { 0xFF, 0xFC };

        /// <summary>Whether the communication has been closed</summary>
        private bool closed;

        /// <summary>The command sent to the device whose reply is being handled</summary>
        private ReadState state;

        /// <summary>
        /// Set back to zero whenever data arrives, so the limit counts consecutive silent timeouts.
        /// </summary>
        private int attempts;                                     
        private System.Timers.Timer timeoutTimer;
                                        
        /// <summary>
        /// Set when any reply to the current request arrives. A header timeout while this is set
        /// does nothing; a frame timeout retries whether or not part of the frame came.
        /// </summary>
        private bool responded;            // whether the device's reply was received

        /// <summary>
        /// With three retries a request is sent at most four times before the session gives up.
        /// </summary>
        private int maxAttempts = 3;                // number of read retries
        #endregion

        #region Constructors
        /// <summary>
        /// The session listens as soon as it is constructed. Update or the finish event
        /// unsubscribes it.
        /// </summary>
        public PollingSession(SerialPort serial)
        {
            port = serial;
            port.DataReceived += new SerialDataReceivedEventHandler(OnDataReceived); // subscribes to the serial port's data event
            CreateTimer(); // creates the read timeout timer
        }
        #endregion

        #region Public Methods
        public void Start() { RequestHeader(); }
        #endregion


        private void StopTimer()
        {
            // Unsubscribes the read timeout handler from the timer
            timeoutTimer.Elapsed -= new ElapsedEventHandler(OnTimeout);

            // Stops the read timeout timer
            timeoutTimer.Stop();
        }

        /// <summary>Creates the timer for the read timeout</summary>
        private void CreateTimer()
        {
            // Creates the timer, which fires once after 2 s
            timeoutTimer = new System.Timers.Timer(2000) { AutoReset = false };

            // Subscribes the read timeout handler to the timer
            timeoutTimer.Elapsed += new ElapsedEventHandler(OnTimeout);
        }

        /// <summary>Handles the read timeout</summary>
        private void OnTimeout(object sender, ElapsedEventArgs e)
        {
            // Returns if the communication has been closed
            if (closed)
                return;

            // A timeout resends the request up to maxAttempts times; after that a header fails the session, and a frame is kept or saved as an error
            switch (state)
            { 
                // If the command is the header request
                case ReadState.AwaitingHeader:
                    // Checks that the sender is the current timer and that no reply has arrived
                    if (sender == timeoutTimer && !responded)
                    {
                        // Checks the number of retries
                        if (attempts < maxAttempts)
                        {
                            // Header retries resend the same request without touching the frame
                            // counter.
                            attempts++;
                            RequestHeader();    // sends the command again
                        }
                        else
                        {
                            var error = new Exception(Strings.StringTable.StringAt26());
                            RaiseFinished(port, new ResultEventArgs(error));
                        }                        
                    }
                    break;

                 // If the command is the frame request
                case ReadState.AwaitingBody:
                    if (sender == timeoutTimer)
                    {
                        // Checks the number of retries
                        if (attempts < maxAttempts)
                        {
                            attempts++;
                            RequestFrame();        // sends the command again
                        }
                        else
                        {
                            // After the last retry, a frame whose partial buffer still passes
                            // IsValidFrame is kept. Otherwise it is recorded as an error and the
                            // download moves on, so one bad frame never stops the others.
                            if (new FrameCodec().IsValidFrame(buffer.ToArray()))
                            {
                                SaveFrame();
                                NextFrame();

                            }
                            else
                            {
                                SaveError(PollState.Paused);
                                NextFrame();
                            }
                        }
                    }
                    break;

                // A timeout in any other state ends the session with an error.
                default:
                    {
                        var error = new Exception(Strings.StringTable.StringAt27());
                        RaiseFinished(port, new ResultEventArgs(error));
                        break;
                    }
            }
        }

        // Sends the Get FramesInfo command
        private void RequestHeader()
        {
            // Returns if the communication has been closed
            if (closed)
                return;

            state = ReadState.AwaitingHeader;         // the current command is the header request

            // The reply to this command is the 38-byte header handled in HandleHeader.
            byte[] command = new CommandBuilder().BuildFramesInfoCommand();

            // Sends the command
            port.Write(command, 0, command.Length);

            // Starts the read timeout timer
            timeoutTimer.Start();
        }

        // Sends the Get Frame command
        private void RequestFrame()
        {
            // Returns if the communication has been closed
            if (closed)
                return;

            state = ReadState.AwaitingBody;      // the current command is the frame request

            // Clears the bytes received before
            buffer.Clear();

            // Builds the request for the frame
            byte[] command = new CommandBuilder().BuildFrameCommand(frameIndex);
            
            // Sends the command
            port.Write(command, 0, command.Length);

            // Starts the read timeout timer
            timeoutTimer.Start();
        }

        /// <summary>Removes a frame's prefix and suffix</summary>
        private byte[] StripFrame(byte[] frame)
        {
            // Keeps Length minus PrefixSize minus SuffixSize bytes after the prefix. A frame
            // shorter than prefix plus suffix yields an empty array.
            return frame.Skip(FrameLayout.PrefixSize).Take(frame.Length - FrameLayout.PrefixSize - FrameLayout.SuffixSize).ToArray();
        }

        /// <summary>Moves on to the next frame</summary>
        private void NextFrame()
        {
            // Returns if the communication has been closed
            if (closed)
                return;

            // Increments the frame index
            frameIndex++;

            // The frame count is reached, so no frames are left
            if (frameIndex == Result().Total())
            {
                // Reached only when frameIndex equals Total. With a Total of 5, frames 0 to 4 have
                // each been saved or recorded as errors by this point.
                Result().Build();

                // Raises the finished event to report that the download is done
                RaiseFinished(port, new ResultEventArgs(Result())); 
            }
            else
            {
                // Stops the read timeout timer and unsubscribes from it
                StopTimer();

                // Creates a new read timeout timer
                CreateTimer();

                // Cleared before the request so the new timer measures silence for this frame
                // only.
                responded = false;

                // Requests the next frame
                RequestFrame();
            }
        }

        /// <summary>Saves the received frame in the batch</summary>
        private void SaveFrame()
        {
            Result().Frames().Add(new RecordFrame(frameIndex, buffer.ToArray()));
        }

        /// <summary>Saves an error in place of the current frame</summary>
        private void SaveError(PollState errorState)
        {
            Result().Frames().Add(new RecordFrame(frameIndex, errorState));
        }

        /// <summary>Raises the finished event</summary>
        private void RaiseFinished(object sender, ResultEventArgs e)
        {
            // Returns if the communication has been closed
            if (closed)
                return;

            // Every outcome passes through here, so no further bytes are handled after the session
            // finishes.
            port.DataReceived -= OnDataReceived;        

            if (finished != null)
                finished(sender, e);
        }
        
        /// <summary>Handles the bytes received from the device</summary>
        private void OnDataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            // Returns if the communication has been closed
            if (closed)
                return;

            // Returns if the port has no bytes to read
            if (port.BytesToRead == 0)
                return;

            // Resets the retries to 0, since data arrived
            attempts = 0;
            
            // Reads the received bytes into a new array
            byte[] data = new byte[port.BytesToRead];
            // The array is sized from BytesToRead at this moment, and bytes arriving later are
            // handled by the next event.
            new FrameCodec().ReadExactly(port, data);
            
            // Handles the data as a header reply when one is awaited, otherwise as frame data
            if (state == ReadState.AwaitingHeader)    
                HandleHeader(data);
            else
                HandleFrame(data);

        }

        private void HandleHeader(byte[] data)
        {
            // Records that a reply arrived
            responded = true;
            
            // The header must arrive within one event. A reply split across two events fails the
            // length check.
            int headerSize = 0x26; // 38-byte header

            // If the byte count is not the header size
            if (data.Length != headerSize)
            {
                var error = new Exception(String.Format(Strings.StringTable.StringAt28(), headerSize, data.Length));
                RaiseFinished(port, new ResultEventArgs(error));
                return;
            }

            // Checks that the header is a valid frame (start byte and CRC)
            if (!new FrameCodec().IsValidFrame(data))
            {
                var error = new Exception(Strings.StringTable.StringAt29());
                RaiseFinished(port, new ResultEventArgs(error));
                return;
            }

            // If it is valid, reads the number of stored frames from it
            // The header as hex text
            string hex = new FrameCodec().ToHexString(data);

            // Gets the number of frames from the first 4 bytes of the body
            int count = new FrameCodec().ParseHex(hex.Substring(14, 8));

            // Creates the batch for that number of frames
            Result(new SegmentBuilder(count));

            // Reports that the device holds no frames and finishes
            if (Result().Total() == 0)
            {
                // With zero stored frames the session finishes at once with an empty batch, and no
                // frame is requested.
                RaiseFinished(port, new ResultEventArgs(Result()));
                return;
            }

            // Stops the read timeout timer and unsubscribes from it
            StopTimer();

            // Creates a new read timeout timer
            CreateTimer();

            responded = false;

            // Requests the first frame
            RequestFrame();
        }

        // Handles the reading of a frame
        private void HandleFrame(byte[] data)
        {
            // Records that a reply arrived
            responded = true;

            // Checks for a first chunk too short to be a frame
            if (buffer.Count == 0 && data.Length < FrameLayout.PrefixSize + FrameLayout.SuffixSize)
            {
                // A first chunk too short to hold prefix and suffix is recorded as an error and
                // still counted, so the download continues with the next frame.
                SaveError(PollState.Finished);
                NextFrame();        // requests the next frame, or after the last one raises the finished event
                return;
            }

            
            // If bytes are missing, the next receive event brings them. All the data is gathered in buffer
            // Checks whether the first chunk has FF FC in the number field (bytes 3 and 4), which marks a reply that is not a data frame
            if (buffer.Count == 0 && new FrameCodec().Slice(data, FrameLayout.NumberOffset, 2).SequenceEqual(headerMarker))
            {
                // A device without this frame replies with FF FC (InfoNumber) in the number field instead of the index

                // Such a reply means the frame is not on the device, so the download stops and reports an error through the finished event
                var error = new Exception(String.Format(Strings.StringTable.StringAt30(), Result().Total(), frameIndex));
                // FF FC at bytes 3 and 4 means the device has no such frame. The whole download
                // then stops with an error naming the total and the index.
                RaiseFinished(port, new ResultEventArgs(error));
                return;

            }

            // Reads the frame's header to get the number of bytes to receive
            if (buffer.Count == 0)
            {
                // Only the first chunk of a frame carries the length, and later chunks are
                // appended without parsing.
                string hex = new FrameCodec().ToHexString(data);

                // Body length, excluding prefix and suffix, from hex characters 10 to 13 (bytes 5 and 6)
                expectedLength = Int32.Parse(hex.Substring(10, 4), NumberStyles.HexNumber);
            }

            buffer.AddRange(data);

            // While bytes are missing, waits for the next event. A timeout requests the frame again, and after the last retry the frame is kept only if valid
            if (buffer.Count - FrameLayout.PrefixSize - FrameLayout.SuffixSize == expectedLength)
            {
                // Checks that the frame is valid (start byte and CRC)
                if (new FrameCodec().IsValidFrame(buffer.ToArray()))
                {
                    // Saves the frame and goes on reading
                    SaveFrame();
                }
                else
                    SaveError(PollState.Active);       // Saves an error for the frame and goes on with the others

                // Advances only on an exact length match. Otherwise the frame waits for more data
                // or for the timeout.
                NextFrame();    // requests the next frame, or after the last one raises the finished event
            }
        }

        // Closes the session
        public void Update()
        {
            // Makes every later handler and request return at once, including a timer that fires
            // after closing.
            closed = true;
            port.DataReceived -= OnDataReceived;
        }
    }
}
