using System;

namespace App.Sync 
{
    /// <summary>Evento que contém uma exceção ou o resultado da leitura dos pacotes</summary>
    public class ResultEventArgs : FaultEventArgs 
    {
        #region Propriedades
        private SegmentBuilder result;
        /// <summary>
        /// Returns the downloaded batch; Error gives the exception.
        /// </summary>
        public SegmentBuilder Result() { return result; }
        private void Result(SegmentBuilder value) { result = value; }
        #endregion

        #region Métodos Construtores
        public ResultEventArgs(Exception exception) : base(exception) { }
        public ResultEventArgs(SegmentBuilder value) 
        {
            Result(value);
        }
        #endregion
    }
}
