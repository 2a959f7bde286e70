using System;

namespace App.Sync 
{
    /// <summary>Evento que contém uma exceção ou o resultado da leitura dos pacotes</summary>
    public class ResultEventArgs : FaultEventArgs 
    {
        #region Propriedades
        private SegmentBuilder result;
        /// <summary>
        /// Returns the downloaded batch, not an exception. Cast to FaultEventArgs to reach the
        /// exception.
        /// </summary>
        public new SegmentBuilder Error() { return result;    }
        private void Error(SegmentBuilder value) { result = value; }
        #endregion

        #region Métodos Construtores
        public ResultEventArgs(Exception exception) : base(exception) { }
        public ResultEventArgs(SegmentBuilder value) 
        {
            Error(value);
        }
        #endregion
    }
}
