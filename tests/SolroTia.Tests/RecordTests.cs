using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using PatientSafety;
using Xunit;

namespace SolroTiaTests {
    public class RecordTests {
        static SerializationInfo Write(SleepTransactionData data) {
            var info = new SerializationInfo(typeof(SleepTransactionData), new FormatterConverter());
            data.GetObjectData(info, new StreamingContext());
            return info;
        }

        [Fact]
        public void SleepTransactionDataRoundTripCarriesEveryWrittenField() {
            var start = new DateTime(2024, 5, 6, 22, 0, 0);
            var data = new SleepTransactionData {
                GuidCase = "case-1", Id_Organization = 7, Comments = "snores", LastUploadUserName = "ada",
                Patient = new Patient { NameFirst = "Ada", NameLast = "Byron" },
                PhysicianReferring = new Physician { Email = "ref@example.org" },
                PhysicianInterpretting = new Physician { Email = "int@example.org" },
                CreateTime = start.AddDays(-1), RequiredByDateTime = start.AddDays(3),
                StartTime = start, EndTime = start.AddHours(8), UploadedCount = 2, UploadedLastDateTime = start.AddHours(9),
                EDFBytes = new byte[] { 1, 2, 3 }, IDTF = new IDTF { Name = "lab" }
            };

            var read = new SleepTransactionData(Write(data), new StreamingContext());

            Assert.Equal("case-1", read.GuidCase);
            Assert.Equal(7, read.Id_Organization);
            Assert.Equal("snores", read.Comments);
            Assert.Equal("ada", read.LastUploadUserName);
            Assert.Same(data.Patient, read.Patient);
            Assert.Same(data.PhysicianReferring, read.PhysicianReferring);
            Assert.Same(data.PhysicianInterpretting, read.PhysicianInterpretting);
            Assert.Equal(data.CreateTime, read.CreateTime);
            Assert.Equal(data.RequiredByDateTime, read.RequiredByDateTime);
            Assert.Equal(start, read.StartTime);
            Assert.Equal(start.AddHours(8), read.EndTime);
            Assert.Equal(2, read.UploadedCount);
            Assert.Equal(start.AddHours(9), read.UploadedLastDateTime);
            Assert.Null(read.EDFBytes);
            Assert.Null(read.IDTF);
        }

        [Fact]
        public void SleepTransactionDataReadsEntriesByNameAndKeepsDefaultsForMissingOnes() {
            var info = new SerializationInfo(typeof(SleepTransactionData), new FormatterConverter());
            info.AddValue("unknown", 1);
            info.AddValue("_comments", "only this");

            var read = new SleepTransactionData(info, new StreamingContext());

            Assert.Equal("only this", read.Comments);
            Assert.Equal(Int32.MinValue, read.UploadedCount);
            Assert.Equal(DateTime.MinValue, read.UploadedLastDateTime);
        }

        [Fact]
        public void PatientBmiAndRequestId() {
            Assert.Equal(25.8, new Patient { WeightLb = 180, HeightInches = 70 }.BMI, 1);
            Assert.Equal(0.0, new Patient { WeightLb = 180 }.BMI);
            Assert.Equal("PSO-12-REQ-345", Patient.GetRequestID("345", 12));
        }

        [Fact]
        public void SleepDataSortsByStartAndRejectsOtherTypes() {
            var late = new SleepData { StartDate = new DateTime(2024, 1, 2), EndDate = new DateTime(2024, 1, 2, 1, 0, 0) };
            var early = new SleepData { StartDate = new DateTime(2024, 1, 1), EndDate = new DateTime(2024, 1, 3) };
            var list = new List<SleepData> { late, early };

            list.Sort();

            Assert.Same(early, list[0]);
            Assert.Throws<ArgumentException>(() => early.CompareTo("not sleep data"));
        }
    }
}
