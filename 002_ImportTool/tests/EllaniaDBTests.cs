/*
 * Checks EllaniaDB.updateMulti against a temporary SQLite file that holds one ΚΑΤΑΧΩΡΗΣΗ table.
 * Each test seeds rows with addRow and passes records of code, day/month/year date, start time and
 * end time through update. It then reads the table back with rows and compares the rows and the
 * collected messages with expected values. Each test instance gets its own file, which the
 * constructor makes and Dispose deletes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ATools;
using Mono.Data.Sqlite;
using Xunit;

namespace ImportTool.Tests
{
    /// <summary>
    /// Runs EllaniaDB on a ΚΑΤΑΧΩΡΗΣΗ table in a SQLite file, through the Access stand-in.
    /// </summary>
    public class EllaniaDBTests : IDisposable
    {
        const string Monday = "2024-03-04", Sunday = "2024-03-10";
        /// <summary>
        /// xUnit builds a new instance for each test, so a fresh random name keeps tests from
        /// sharing rows.
        /// </summary>
        readonly string dbPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".accdb");
        readonly List<MessageEventArgs> messages = new List<MessageEventArgs>();

        public EllaniaDBTests()
        {
            // Opening this connection creates the file. The file has to exist before EllaniaDB
            // opens it, because EllaniaDB's connection refuses a missing database.
            execute("create table ΚΑΤΑΧΩΡΗΣΗ (ΗΜΕΡΟΜΗΝΙΑ text, [ΚΩΔΙΚΟΣ ΕΡΓΑΖΟΜΕΝΟΥ] integer, ΗΜΕΡΑ text, " +
                    "[ΩΡΑ ΕΙΣΟΔΟΥ Α] text, [ΩΡΑ ΕΞΟΔΟΥ Α] text, [ΥΠΕΡ ΕΡΓΟΣΤΑΣΙΟΥ] real, [ΤΥΠΟΣ ΗΜΕΡΑΣ] text)");
        }

        public void Dispose() => File.Delete(dbPath);

        void execute(string sql)
        {
            using (var conn = new SqliteConnection("Data Source=" + dbPath))
            using (var cmd = new SqliteCommand(sql, conn))
            {
                conn.Open();
                cmd.ExecuteNonQuery();
            }
        }

        void addRow(string date, int code, string day, string start = null, string end = null)
        {
            // Values are pasted into the SQL text, so they must contain no quotes. A null start or
            // end becomes SQL null, and the hours and day-type columns always start null.
            execute(string.Format("insert into ΚΑΤΑΧΩΡΗΣΗ values ('{0}', {1}, '{2}', {3}, {4}, null, null)", date, code, day,
                start == null ? "null" : "'" + start + "'", end == null ? "null" : "'" + end + "'"));
        }

        /// <summary>
        /// Each row as "date code start end hours type", ordered by date and code.
        /// </summary>
        List<string> rows()
        {
            var result = new List<string>();
            using (var conn = new SqliteConnection("Data Source=" + dbPath))
            using (var cmd = new SqliteCommand("select * from ΚΑΤΑΧΩΡΗΣΗ order by ΗΜΕΡΟΜΗΝΙΑ, [ΚΩΔΙΚΟΣ ΕΡΓΑΖΟΜΕΝΟΥ]", conn))
            {
                conn.Open();
                using (var reader = cmd.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        // Column 2, the day name, is skipped. Null columns print as empty text, so
                        // an untouched row reads as "2024-03-04 3    " with four trailing spaces.
                        result.Add(string.Join(" ", reader[0], reader[1], reader[3], reader[4], reader[5], reader[6]));
                    }
                }
            }
            return result;
        }

        int update(params string[][] records)
        {
            var db = new EllaniaDB(dbPath);
            db.Message += (sender, args) => messages.Add(args);
            return db.updateMulti(records.ToList());
        }

        List<string> warnings() =>
            messages.Where(m => m.MessageType == MessageEventArgs.MessageTypes.warning).Select(m => m.Message).ToList();

        [Fact]
        public void UpdateMultiFillsOnlyTheRowsItsRulesAllow()
        {
            addRow(Monday, 1, "Δευτέρα");
            addRow(Monday, 2, "Δευτέρα");
            addRow(Monday, 3, "Δευτέρα");
            addRow(Monday, 4, "Δευτέρα", "08:00", "16:00");
            addRow(Sunday, 1, "Κυριακή");
            addRow(Sunday, 2, "Κυριακή");

            // Code 1 fills normally, and code 2 with 00:00 times is marked ΑΠΟΥΣΙΑ. The date
            // 4/3/2024 matches its row just as 04/03/2024 does. Code 3, with a 00:00 start but a
            // real end, is refused. Code 4 already has times and is kept, and code 5 has no row at
            // all.
            int updated = update(
                new[] { "1", "04/03/2024", "07:58", "16:02" },
                new[] { "2", "4/3/2024", "00:00", "00:00" },
                new[] { "1", "10/03/2024", "00:00", "00:00" },
                new[] { "2", "10/3/2024", "08:20", "17:40" },
                new[] { "3", "04/03/2024", "00:00", "16:00" },
                new[] { "4", "04/03/2024", "09:00", "17:00" },
                new[] { "5", "04/03/2024", "08:00", "16:00" });

            Assert.Equal(4, updated);
            // Sunday worked hours are expected negated: 08:30 to 17:30 is 9 hours, stored as -9.
            // Monday's filled row gets 0.
            Assert.Equal(new[]
            {
                "2024-03-04 1 07:58 16:02 0 ΕΡΓΑΣΙΜΗ",
                "2024-03-04 2 00:00 00:00 0 ΑΠΟΥΣΙΑ",
                "2024-03-04 3    ",
                "2024-03-04 4 08:00 16:00  ",
                "2024-03-10 1 00:00 00:00 0 ΚΥΡΙΑΚΗ",
                // 08:20 rounds to 08:30 and 17:40 to 17:30.
                "2024-03-10 2 08:20 17:40 -9 ΕΡΓΑΣΙΜΗ",
            }, rows());
            Assert.Equal(new[]
            {
                "Η καταχώρηση με κωδικό εργ. 3 και ημ/νια 2024-03-04 δεν θα αλλάξει, λάθος καταχώρηση.",
                "Η καταχώρηση με κωδικό εργ. 4 και ημ/νια 2024-03-04 δεν θα αλλάξει, έχουν δωθεί ήδη τιμές.",
                "Η εγγραφή με κωδ. 5 και ημ/νια 04/03/2024 δεν υπάρχει στην βάση. Επιλέξτε 'Μαζικές καταχωρήσεις εργασίας' για την ημ/νια.",
            }, warnings());
            Assert.Equal(4, messages.Count(m => m.MessageType == MessageEventArgs.MessageTypes.information));
        }

        [Fact]
        public void SundayHoursFollowTheRoundingRules()
        {
            for (int code = 1; code <= 5; code++)
            {
                addRow(Sunday, code, "Κυριακή");
            }

            // Together these cases expect a start rounded up to the half hour unless it is within
            // five minutes past one, and an end rounded down to the half hour. For example, 08:36
            // gives 09:00, 08:35 gives 08:30 and 16:29 gives 16:00.
            update(
                new[] { "1", "10/03/2024", "07:05", "16:29" },  // 07:00 to 16:00
                new[] { "2", "10/03/2024", "08:35", "17:45" },  // 08:30 to 17:30
                new[] { "3", "10/03/2024", "08:36", "17:15" },  // 09:00 to 17:00
                new[] { "4", "10/03/2024", "17:00", "08:00" },  // an end before the start gives 0
                new[] { "5", "10/03/2024", "23:40", "23:50" }); // the next midnight to 23:30 gives 0

            // All rows share one date, so they come back ordered by code, and field 4 of each row
            // is the hours column.
            Assert.Equal(new[] { "-9", "-9", "-8", "0", "0" }, rows().Select(row => row.Split(' ')[4]));
        }
    }
}
