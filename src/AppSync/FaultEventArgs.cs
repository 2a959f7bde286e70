/*
 * Event data with an optional exception: the parameterless constructor leaves it null, and callers
 * test Error() against null to tell failure from success.
 */
using System;

namespace App.Sync 
{
    public class FaultEventArgs : EventArgs 
    { 
        private Exception error;

        public Exception Error() 
        { 
            return error; 
        }

        private void Error(Exception value) 
        { 
            error = value; 
        }

        public FaultEventArgs() { } 

        public FaultEventArgs(Exception value) 
        { 
            Error(value); 
        }
    }
}
