using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Web.Services.Protocols;
using System.Windows.Forms;
using DalroLor;
using PatientSafety;
using PatientSafety.HttpClient;
using PatientSafety.HttpClient.Models;
using SolroTia.EDF;
using SolroTia.UI;

namespace SolroTia
{
    /// <summary>
    /// Takes the studies chosen in the wizard, or an EDF already stored as the current case,
    /// through the steps of FileProgressState: download from the oximeter, the EDF, the case
    /// files in the data folder, the upload to the report service, the report and its PDF beside
    /// the case. Each study becomes a case of its own; afterwards a new case is started.
    /// </summary>
    public class FileManager : IDisposable
    {
        private class Item
        {
            public string Name;
            public SleepStudy Study;
            public byte[] Edf;
            public FileProgressState State;
        }

        private readonly List<Item> items = new List<Item>();

        /// <summary>
        /// A study to download; the name (its duration) is what the log shows.
        /// </summary>
        public void AddStudy(string name, SleepStudy study)
        {
            items.Add(new Item { Name = name, Study = study });
        }

        /// <summary>
        /// The EDF of the current case, already stored by ImportEDF, to send.
        /// </summary>
        public void AddStudy(string name, byte[] edf)
        {
            items.Add(new Item { Name = name, Edf = edf });
        }

        public void SaveFile(string name, byte[] edf)
        {
            AddStudy(name, edf);
            WriteFilesToRepository();
        }

        public void WriteFilesToRepository()
        {
            SleepTransactionData current = Global.SleepTransactionData;
            string errors = string.Empty;
            foreach (Item item in items.Where(i => i.State == FileProgressState.Waiting))
            {
                SleepTransactionData data = current;
                string path = Global.studyedffilepath;
                if (item.Study != null && item != items[0])
                {
                    data = NewCaseOf(current);
                    path = ucPatientSleepStudy.GetUniqueFileName(data.Patient.RequestNumber);
                }
                try
                {
                    if (item.Study != null)
                    {
                        SetState(item, FileProgressState.Downloading);
                        List<IOximeterRecording> recordings = Download(item.Study);
                        SetState(item, FileProgressState.CreatingEDF);
                        data.EDFBytes = WriteEdf(IOximeterRecording.CombineAndPadRecordings(recordings));
                        data.StartTime = item.Study.Start;
                        data.EndTime = item.Study.End;
                        data.CreateTime = DateTime.Now;
                        Global.WriteToDisk(path, data);
                    }
                    else
                    {
                        data.EDFBytes = item.Edf;
                    }
                    Upload(item, data, path);
                    SetState(item, FileProgressState.Complete);
                }
                catch (Exception e) when (e is WebException || e is SoapException || e is IOException)
                {
                    SetState(item, FileProgressState.Error);
                    Log.AddNewLogEntry(item.Name + PatientConnectionResources.COLON + e.Message);
                    errors += e.Message + Environment.NewLine;
                }
            }
            if (Global.DocumentViewer != null)
            {
                Global.DocumentViewer.CreatePatientRecordControls();
            }
            Global.SleepTransactionData = new SleepTransactionData();
            Global.studyedffilepath = null;
            if (errors.Length > 0)
            {
                MessageBox.Show(errors, PatientConnectionResources.APPNAME, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Releases the queued studies and their EDF bytes.
        /// </summary>
        public void Dispose()
        {
            items.Clear();
        }

        private static void SetState(Item item, FileProgressState state)
        {
            item.State = state;
            Log.AddNewLogEntry(item.Name + PatientConnectionResources.COLON + state);
        }

        private static List<IOximeterRecording> Download(SleepStudy study)
        {
            Global.IsDeviceDownloading = true;
            try
            {
                return Global.CurrentOximeter.GetAndInterpretRecordings(study);
            }
            finally
            {
                Global.IsDeviceDownloading = false;
            }
        }

        /// <summary>
        /// Each signal in its type's physical range, on the full 16-bit digital range.
        /// </summary>
        private static byte[] WriteEdf(IOximeterRecording recording)
        {
            var edf = new EDFFile();
            edf.Header.StartDateTime = recording.StartTime;
            foreach (OximeterSignal signal in recording.Signals)
            {
                edf.addSignal(signal.GetEDFSignal(short.MaxValue, short.MinValue, signal.DigMax, signal.DigMin), signal.Samples);
            }
            return edf.getEDFFileBytes();
        }

        /// <summary>
        /// Another study of the same patient, as a case of its own.
        /// </summary>
        private static SleepTransactionData NewCaseOf(SleepTransactionData data)
        {
            return new SleepTransactionData
            {
                Patient = data.Patient,
                Comments = data.Comments,
                Id_Organization = data.Id_Organization,
                RequiredByDateTime = data.RequiredByDateTime
            };
        }

        /// <summary>
        /// Sends the patient (with the address, where it has one) and the study's EDF, stores the
        /// report's guid in the case, asks for the report and keeps its PDF where the case row
        /// looks for it.
        /// </summary>
        private static void Upload(Item item, SleepTransactionData data, string path)
        {
            SetState(item, FileProgressState.Uploading);
            string login = Global.AppConfig.Login, password = Global.AppConfig.Password;
            int organization = Global.AppConfig.DefaultOrganization_ID;
            Global.IsUploading = true;
            try
            {
                var patient = ReportManagerHttpClientWrapper.PostOrPut<PatientSafety.HttpClient.Models.Patient>(login, password, "api/Patients",
                    new Dictionary<string, object> { { "requestNumber", data.Patient.RequestNumber }, { "organizationId", organization } },
                    new PatientSafety.HttpClient.Models.Patient(organization, data.Patient));
                if (!string.IsNullOrEmpty(data.Patient.Address1))
                {
                    var address = ReportManagerHttpClientWrapper.Post<Address>(login, password, "api/Addresses", new Address(data.Patient));
                    ReportManagerHttpClientWrapper.PostIfNotExists<PatientAddress>(login, password, "api/PatientAddresses",
                        new Dictionary<string, object> { { "patientId", patient.id }, { "addressId", address.id } },
                        new PatientAddress(address.id) { patientId = patient.id, typeId = (int)Types.Billing, primary = true });
                }
                data.PhysicianReferring = Global.GetReferringPhysicianObject();
                data.PhysicianInterpretting = Global.GetInterpretingPhysicianObject();
                Report report = ReportManagerHttpClientWrapper.PostReports(login, password, Path.ChangeExtension(path, PatientConnectionResources.EXTENSION_EDF),
                    data.StartTime, data.EndTime, organization, patient.id.Value,
                    data.PhysicianReferring == null ? -1 : data.PhysicianReferring.IdUser ?? -1,
                    data.PhysicianInterpretting == null ? -1 : data.PhysicianInterpretting.IdUser ?? -1);
                data.GuidCase = report.guid;
                data.UploadedLastDateTime = DateTime.Now;
                data.UploadedCount = Math.Max(0, data.UploadedCount) + 1;
                data.LastUploadUserName = login;
                data.Id_Organization = organization;
                Global.WriteToDisk(path, data);

                SetState(item, FileProgressState.Interpretting);
                ReportManagerHttpClientWrapper.PostPdf(login, password, report.id.Value);
                SetState(item, FileProgressState.DownloadingPDF);
                File.WriteAllBytes(Global.AppDataPath + data.StartTime.ToString(My.Resources.Resources.PdfStartTimeFormat) + data.EndTime.ToString(My.Resources.Resources.PdfEndTimeFormat)
                    + data.GuidCase + My.Resources.Resources.ReportPdfExtension, ReportManagerHttpClientWrapper.GetPdf(login, password, report.id.Value));
            }
            finally
            {
                Global.IsUploading = false;
            }
        }
    }
}
