/*
 * Holds one case: its organization, patient, referring and interpreting physicians, timing,
 * comments and upload bookkeeping, plus raw recording bytes and an IDTF object. Every property
 * passes straight through to its private field, with no checks or copying. Custom serialization
 * runs in pairs: GetObjectData writes thirteen named entries from the fields, and the
 * serialization constructor walks whatever entries the stream holds and assigns each through its
 * property. Patient and Physician are marked Serializable, so they travel as nested objects inside
 * this record.
 */
using System;
using System.Net.Mail;
using System.Runtime.Serialization;

namespace PatientSafety {
    /// <summary>
    /// Case record with custom serialization. EDFBytes and IDTF are not written by GetObjectData,
    /// so they are empty after a serialize round trip.
    /// </summary>
    [System.Serializable]
    public class SleepTransactionData : ISerializable {
        private string _guidCaseField;
        private int id_organization;
        private Patient _patient;
        /// <summary>
        /// Holds whatever array the setter was given, not a copy, so later changes to the caller's
        /// array show up here.
        /// </summary>
        private byte[] edf_bytes;
        private IDTF _idtf;
        private Physician _physician_referring;
        private Physician _physician_interpretting;
        private string _comments;
        private string _lastuploadusername;
        /// <summary>
        /// With no initializer this starts at default(DateTime), which equals DateTime.MinValue,
        /// the same value used below to mean "never uploaded". A maintainer cannot tell an unset
        /// create time from a real one by value alone.
        /// </summary>
        private DateTime _createtime;
        private DateTime _requireddate;
        /// <summary>
        /// MinValue marks "never uploaded"; callers must test for it rather than for null.
        /// </summary>
        private DateTime _uploaded_DateTime = DateTime.MinValue;
        /// <summary>
        /// Int32.MinValue marks an unknown upload count, distinct from a real count of zero.
        /// </summary>
        private int _uploaded_count = Int32.MinValue;
        /// <summary>
        /// Start and end stay at MinValue until set, both on a new object and after loading a
        /// stream that lacks these entries.
        /// </summary>
        private DateTime _startTime = DateTime.MinValue;
        private DateTime _endTime = DateTime.MinValue;

       public string GuidCase {
            get {
                return this._guidCaseField;
            } set {
                this._guidCaseField = value;
            }
        }
        public int Id_Organization {
            get {
                return id_organization;
            }
            set {
                id_organization = value;
            }
        }

        public Patient Patient {
            get {
                 return _patient;
            }
            set {
                 _patient=value;
            }
        }

        public DateTime UploadedLastDateTime {
            get {
                 return _uploaded_DateTime;
            }
            set {
                 _uploaded_DateTime=value;
            }
        }

        public int UploadedCount {
            get {
                 return _uploaded_count;
            }
            set {
                 _uploaded_count=value;
            }
        }
        public DateTime StartTime {
            get {
                 return _startTime;
            } set {
                 _startTime=value;
            }
        }
        public DateTime EndTime {
            get {
                 return _endTime;
            } set {
                 _endTime=value;
            }
        }
        /// <summary>
        /// Returns the stored array itself, so a caller that writes into it changes this record's
        /// bytes.
        /// </summary>
        public byte[] EDFBytes {
            get {
                 return edf_bytes;
            } set {
                 edf_bytes=value;
            }
        }
        /// <summary>
        /// Like EDFBytes, this value exists only in memory and is lost when the record is
        /// serialized.
        /// </summary>
        public IDTF IDTF {
            get {
                 return _idtf;
            } set {
                 _idtf=value;
            }
        }
        public Physician PhysicianReferring {
            get {
                 return _physician_referring;
            } set {
                 _physician_referring=value;
            }
        }
        public Physician PhysicianInterpretting {
            get {
                 return _physician_interpretting;
            } set {
                 _physician_interpretting=value;
            }
        }

        public string Comments {
            get {
                 return _comments;
            }
            set {
                 _comments=value;
            }
        }
        public string LastUploadUserName {
            get {
                return _lastuploadusername;
            }
            set {
                _lastuploadusername = value;
            }
        }
        public DateTime CreateTime {
            get {
                 return _createtime;
            } set {
                 _createtime=value;
            }
        }
        public DateTime RequiredByDateTime {
            get {
                 return _requireddate;
            } set {
                 _requireddate=value;
            }
        }

        /// <summary>
        /// A new record keeps every field initializer: uploaded time, start and end at MinValue,
        /// upload count at Int32.MinValue, and all references null.
        /// </summary>
        public SleepTransactionData() { }

        /// <summary>
        /// Reads entries by name, so a stream missing some entries still loads and leaves those
        /// fields at their defaults (for example, UploadedCount stays Int32.MinValue). Unknown
        /// names are ignored.
        /// </summary>
        public SleepTransactionData(SerializationInfo info, StreamingContext context) {
            // The loop visits only the entries actually stored, so its order follows the stream,
            // not the order of the cases below.
            SerializationInfoEnumerator enumerator = info.GetEnumerator();
            while (enumerator.MoveNext()) {
                SerializationEntry entry = enumerator.Current;
                // These names must stay identical to the keys written in GetObjectData, or the
                // value is silently dropped.
                switch (entry.Name) {
                    case "_comments":
                        // Each case reads its value by name with the expected type; GetValue
                        // converts the stored value to that type and throws if it cannot, which
                        // stops the whole load.
                        Comments = (string)info.GetValue("_comments", typeof(string));
                        break;

                    case "_createtime":
                        CreateTime = (DateTime)info.GetValue("_createtime", typeof(DateTime));
                        break;

                    case "_guidCaseField":
                       GuidCase = (string)info.GetValue("_guidCaseField", typeof(string));
                        break;

                    case "id_organization":
                        Id_Organization = (int)info.GetValue("id_organization", typeof(int));
                        break;

                    case "_lastuploadusername":
                        LastUploadUserName = (string)info.GetValue("_lastuploadusername", typeof(string));
                        break;

                    case "_patient":
                        // Rebuilds the nested Patient from its own serialized fields; a stored
                        // null comes back as null.
                        this.Patient  = (Patient)info.GetValue("_patient", typeof(Patient));
                        break;

                    case "_physician_interpretting":
                        PhysicianInterpretting = (Physician)info.GetValue("_physician_interpretting", typeof(Physician));
                        break;

                    case "_physician_referring":
                        PhysicianReferring = (Physician)info.GetValue("_physician_referring", typeof(Physician));
                        break;

                    case "_requireddate":
                        RequiredByDateTime = (System.DateTime)info.GetValue("_requireddate", typeof(DateTime));
                        break;

                    case "_startTime":
                        StartTime = (System.DateTime)info.GetValue("_startTime", typeof(DateTime));
                        break;

                    case "_endTime":
                        EndTime = (System.DateTime)info.GetValue("_endTime", typeof(DateTime));
                        break;

                    case "_uploaded_count":
                        // A stored Int32.MinValue comes back unchanged, so an unknown count stays
                        // distinguishable from zero after loading.
                        UploadedCount = (int)info.GetValue("_uploaded_count", typeof(Int32));
                        break;

                    case "_uploaded_DateTime":
                        UploadedLastDateTime = (System.DateTime)info.GetValue("_uploaded_DateTime", typeof(DateTime));
                        break;
                }
            }
        }

        /// <summary>
        /// Keys here are the stored format; renaming one breaks reading data written earlier.
        /// </summary>
        public void GetObjectData(SerializationInfo info, StreamingContext context) {
            // Reads fields directly rather than through properties; null strings and null
            // references are written as null and restored as null.
            info.AddValue("_comments", _comments);
            info.AddValue("_createtime", _createtime);
            info.AddValue("_guidCaseField", _guidCaseField);
            info.AddValue("id_organization", id_organization);
            info.AddValue("_lastuploadusername", _lastuploadusername);
            // Patient and both physicians are written as nested objects, so their own
            // serialization rules apply to what they contain.
            info.AddValue("_patient", this._patient);
            info.AddValue("_physician_interpretting", _physician_interpretting);
            info.AddValue("_physician_referring", _physician_referring);
            info.AddValue("_requireddate", _requireddate);
            info.AddValue("_startTime", _startTime);
            info.AddValue("_endTime", _endTime);
            // The marker values are written as they stand, so "never uploaded" and "unknown count"
            // survive a round trip instead of turning into real-looking values.
            info.AddValue("_uploaded_count", _uploaded_count);
            info.AddValue("_uploaded_DateTime", _uploaded_DateTime);
        }
     }
}
