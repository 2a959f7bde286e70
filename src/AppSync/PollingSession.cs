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

        #region Eventos
        private EventHandler<ResultEventArgs> finished;

        public void AddFinished(EventHandler<ResultEventArgs> handler) { finished = (EventHandler<ResultEventArgs>)Delegate.Combine(finished, handler); }
        public void RemoveFinished(EventHandler<ResultEventArgs> handler) { finished = (EventHandler<ResultEventArgs>)Delegate.Remove(finished, handler); }
        #endregion

        #region Propriedades
                    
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

        #region Construtoras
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

        #region Métodos Públicos
        public void Start() { RequestHeader(); }
        #endregion


        private void StopTimer()
        {
            // remove o evento do timeout de leitura do contador inicial
            timeoutTimer.Elapsed -= new ElapsedEventHandler(OnTimeout);

            // Para e encerra o timeout de leitura
            timeoutTimer.Stop();
        }

        /// <summary>Creates the timer for the read timeout</summary>
        private void CreateTimer()
        {
            // Inicializa o contador
            timeoutTimer = new System.Timers.Timer(2000) { AutoReset = false };

            // atribuição do evento de leitura no timeout do contador
            timeoutTimer.Elapsed += new ElapsedEventHandler(OnTimeout);
        }

        /// <summary>Handles the read timeout</summary>
        private void OnTimeout(object sender, ElapsedEventArgs e)
        {
            // verifica se comunicação foi encerrada
            if (closed)
                return;

            // Caso o serial tenha recebido dados e o timeout tenha ocorrido, interrompe a leitura enviando um evento de FALHA
            switch (state)
            { 
                // se o comando for o de cabeçalho
                case ReadState.AwaitingHeader:
                    // verifica se o TIMER objeto é o mesmo e se a leitura não foi completada
                    if (sender == timeoutTimer && !responded)
                    {
                        // verifica o número de tentativas
                        if (attempts < maxAttempts)
                        {
                            // Header retries resend the same request without touching the frame
                            // counter.
                            attempts++;
                            RequestHeader();    // chama outra vez o comando
                        }
                        else
                        {
                            var error = new Exception(Strings.StringTable.StringAt26());
                            RaiseFinished(port, new ResultEventArgs(error));
                        }                        
                    }
                    break;

                 // se o comando for o de leitura do frame
                case ReadState.AwaitingBody:
                    if (sender == timeoutTimer)
                    {
                        // verifica o número de tentativas
                        if (attempts < maxAttempts)
                        {
                            attempts++;
                            RequestFrame();        // chama outra vez o comando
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
            // verifica se comunicação foi encerrada
            if (closed)
                return;

            state = ReadState.AwaitingHeader;         // comando atual é o de cabeçalho

            // The reply to this command is the 38-byte header handled in HandleHeader.
            byte[] command = new CommandBuilder().BuildFramesInfoCommand();

            // envia os dados
            port.Write(command, 0, command.Length);

            // inicializa o timer para ativar o timeout de leitura (cronômetro Timer)
            timeoutTimer.Start();
        }

        // Sends the Get Frame command
        private void RequestFrame()
        {
            // verifica se comunicação foi encerrada
            if (closed)
                return;

            state = ReadState.AwaitingBody;      // comando atual é o de leitura do frame

            // limpa a lista anterior
            buffer.Clear();

            // cria a trama do frame
            byte[] command = new CommandBuilder().BuildFrameCommand(frameIndex);
            
            // envia os dados
            port.Write(command, 0, command.Length);

            // inicializa o timer para ativar o timeout de leitura (cronômetro Timer)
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
            // verifica se comunicação foi encerrada
            if (closed)
                return;

            // Incrementa número do frame
            frameIndex++;

            // contador de frames acabou, supõe não ter mais frames
            if (frameIndex == Result().Total())
            {
                // Reached only when frameIndex equals Total. With a Total of 5, frames 0 to 4 have
                // each been saved or recorded as errors by this point.
                Result().Build();

                // Envia evento ao processo principal informando o término do processo de download
                RaiseFinished(port, new ResultEventArgs(Result())); 
            }
            else
            {
                // Desliga o timer de atualização do porcesso
                StopTimer();

                // Reinicia o contador para o timeout
                CreateTimer();

                // Cleared before the request so the new timer measures silence for this frame
                // only.
                responded = false;

                // Inicia a busca do próximo pacote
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
            // verifica se comunicação foi encerrada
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
            // verifica se comunicação foi encerrada
            if (closed)
                return;

            // caso a porta esteja vazia, cancela o tratamento do pacote
            if (port.BytesToRead == 0)
                return;

            // volta ao número 0 de tentativas, pois recebeu os dados
            attempts = 0;
            
            // armazena os bytes recebidos em um buffer de dados
            byte[] data = new byte[port.BytesToRead];
            // The array is sized from BytesToRead at this moment, and bytes arriving later are
            // handled by the next event.
            new FrameCodec().ReadExactly(port, data);
            
            // trata a trama recebida
            if (state == ReadState.AwaitingHeader)    
                HandleHeader(data);
            else
                HandleFrame(data);

        }

        private void HandleHeader(byte[] data)
        {
            // Informa que a leitura do pacote retornou
            responded = true;
            
            // The header must arrive within one event. A reply split across two events fails the
            // length check.
            int headerSize = 0x26; // 38 bytes de Header

            // caso o número de bytes seja muito pequeno
            if (data.Length != headerSize)
            {
                var error = new Exception(String.Format(Strings.StringTable.StringAt28(), headerSize, data.Length));
                RaiseFinished(port, new ResultEventArgs(error));
                return;
            }

            // verifica se o header do frame é válido
            if (!new FrameCodec().IsValidFrame(data))
            {
                var error = new Exception(Strings.StringTable.StringAt29());
                RaiseFinished(port, new ResultEventArgs(error));
                return;
            }

            // Caso esteja correto, inicia a consulta para obter o número de frames armazenado
            // Cabeçalho inicial
            string hex = new FrameCodec().ToHexString(data);

            // Recupera o número de frames
            int count = new FrameCodec().ParseHex(hex.Substring(14, 8));

            // Inicia o contador de frames
            Result(new SegmentBuilder(count));

            // Informa que o equipamento não possui nenhum pacote e encerra
            if (Result().Total() == 0)
            {
                // With zero stored frames the session finishes at once with an empty batch, and no
                // frame is requested.
                RaiseFinished(port, new ResultEventArgs(Result()));
                return;
            }

            // desliga e limpa o timer de timeout de leitura
            StopTimer();

            // reinicia o contador de timeout de leitura
            CreateTimer();

            responded = false;

            // Inicia a busca do próximo pacote
            RequestFrame();
        }

        // Handles the reading of a frame
        private void HandleFrame(byte[] data)
        {
            // Informa que o pacote retornou
            responded = true;

            // verifica se é a primeira leitura (e se o número de bytes não é válido)
            if (buffer.Count == 0 && data.Length < FrameLayout.PrefixSize + FrameLayout.SuffixSize)
            {
                // A first chunk too short to hold prefix and suffix is recorded as an error and
                // still counted, so the download continues with the next frame.
                SaveError(PollState.Finished);
                NextFrame();        // se é o último, envia evento informando término do processo de download
                return;
            }

            
            // Caso falte algum byte, aguardaremos o próximo evento de recepção. Todos os dados serão inclusos em [buffer]
            // verifica se é a primeira leitura (frame[0]) {FF FC} (possível início do HEADER de um frame válido)
            if (buffer.Count == 0 && new FrameCodec().Slice(data, FrameLayout.NumberOffset, 2).SequenceEqual(headerMarker))
            {
                // Caso esse frame não exista no equipamento, responderá com FF FC 00 00 FF FC FF FF FF FF FF FF FF FF {Total de frames} FF FF FF FF FF FF FF FF + CRC

                // Caso a mensagem recebida contenha este caracter, indica que o pacote não está no equipamento e o processo deve ser interrompido e informado erro ao programa principal
                var error = new Exception(String.Format(Strings.StringTable.StringAt30(), Result().Total(), frameIndex));
                // FF FC at bytes 3 and 4 means the device has no such frame. The whole download
                // then stops with an error naming the total and the index.
                RaiseFinished(port, new ResultEventArgs(error));
                return;

            }

            // Obtém o HEADER DO FRAME para buscar o número de bytes a receber
            if (buffer.Count == 0)
            {
                // Only the first chunk of a frame carries the length, and later chunks are
                // appended without parsing.
                string hex = new FrameCodec().ToHexString(data);

                // Tamanho total do pacote, em hexadecimal, nos caracteres 10 a 13 do cabeçalho
                expectedLength = Int32.Parse(hex.Substring(10, 4), NumberStyles.HexNumber);
            }

            buffer.AddRange(data);

            // Caso a quantidade de bytes recebidos CONTINUE faltando.. aguardar a leitura do próximo evento. Se o Contador ele finalizará o processo com os dados incompletos/frame inválido.
            if (buffer.Count - FrameLayout.PrefixSize - FrameLayout.SuffixSize == expectedLength)
            {
                // Verifica se o CRC é válido
                if (new FrameCodec().IsValidFrame(buffer.ToArray()))
                {
                    // Salva o frame e continua a leitura
                    SaveFrame();
                }
                else
                    SaveError(PollState.Active);       // Salva o Frame como inválido e continua a leitura dos outros

                // Advances only on an exact length match. Otherwise the frame waits for more data
                // or for the timeout.
                NextFrame();    // se é o último, envia evento informando término do processo de download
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
