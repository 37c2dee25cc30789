/*
 * Writes time-clock records into an Access table over OleDb. Each record is a string array holding
 * employee code, date text, start time and end time. insertMulti adds new rows and fills the other
 * columns with fixed values. updateMulti only fills times on existing rows that have none, and
 * picks a day type for each. On Sundays it also stores an hours value from getIperErgostasiou.
 * Progress, warnings and SQL text go out through the Message event, which MainWindow routes to its
 * log.
 */
using ATools;
using System;
using System.Collections.Generic;
using System.Data.OleDb;
using System.Linq;

namespace ImportTool
{
    /// <summary>
    /// Both public methods open their own connection from the inherited connectionString, so one
    /// instance can be reused for several calls.
    /// </summary>
    class EllaniaDB : AccessDBLoader, ITypedMessagingObject
    {

        

        public EllaniaDB(string path) : base(path)
        {

        }

        /// <summary>
        /// Returns the sum of rows reported by each insert. A record with a non-numeric code throws
        /// from int.Parse part way through, and rows inserted before it stay in the table.
        /// </summary>
        public int insertMulti(List<string[]> records)
        {
            int inserted = 0;
            // The last two columns always get 0 and the working-day type, whatever the record
            // holds.
            string query = "insert into ΚΑΤΑΧΩΡΗΣΗ (ΗΜΕΡΟΜΗΝΙΑ, [ΚΩΔΙΚΟΣ ΕΡΓΑΖΟΜΕΝΟΥ], [ΩΡΑ ΕΙΣΟΔΟΥ Α], [ΩΡΑ ΕΞΟΔΟΥ Α], [ΥΠΕΡ ΕΡΓΟΣΤΑΣΙΟΥ], [ΤΥΠΟΣ ΗΜΕΡΑΣ])  VALUES (?, ?, ?, ?, 0, 'ΕΡΓΑΣΙΜΗ'); ";

            using(OleDbConnection conn = new OleDbConnection(connectionString))
            {
                conn.Open();

                foreach(string[] data in records)
                {
                    using (OleDbCommand cmd = new OleDbCommand(query, conn))
                    {
                        // OleDb binds ? placeholders by position, not by name, so these calls must
                        // follow the column order of the query: date, code, start, end.
                        cmd.Parameters.AddWithValue("@date", data[1]);
                        cmd.Parameters.AddWithValue("@code", int.Parse(data[0]));
                        cmd.Parameters.AddWithValue("@start", data[2]);
                        cmd.Parameters.AddWithValue("@end", data[3]);
                        inserted += cmd.ExecuteNonQuery();
                    }
                }

                conn.Close();
            }

            return inserted;
        }

        /// <summary>
        /// Expects "H:mm" text for both times. The start is rounded to a half hour with a
        /// six-minute grace, and the end is rounded down to a half hour. The span is then counted
        /// in half hours and returned as a negated number of hours, or 0 when the span is not
        /// positive.
        /// </summary>
        private double getIperErgostasiou(string startTime, string endTime)
        {
            double hours = 0;

            int startH = int.Parse(startTime.Split(':')[0]);
            int startM = int.Parse(startTime.Split(':')[1]);
            int endH = int.Parse(endTime.Split(':')[0]);
            int endM = int.Parse(endTime.Split(':')[1]);

            
            // Example: 08:04 becomes 08:00, 08:20 becomes 08:30, and 08:40 becomes 09:00 through
            // the hour increment below.
            if(startM < 6)
            {
                startM = 0;
            }
            else if(startM < 36)
            {
                startM = 30;
            }
            else
            {
                startM = 0;
                startH++;
            }

            // Example: 16:29 becomes 16:00 and 16:45 becomes 16:30.
            if (endM < 30)
            {
                endM = 0;
            }
            else
            {
                endM = 30;
            }


            // Both times share the same date, so an end that is earlier than the start gives a
            // negative span. A start at 23:36 or later rounds to midnight of the next day; the hours
            // are added because DateTime rejects hour 24.
            DateTime dtstart = new DateTime(2000, 1, 2, 0, startM, 0).AddHours(startH);
            DateTime dtend = new DateTime(2000, 1, 2, endH, endM, 0);


            var timeBetween = dtend - dtstart;

            // Both rounded times sit on a half hour, so the division gives a whole number and the
            // rounding never changes it. Example: 08:00 to 16:30 is 510 minutes, 17 half hours,
            // 8.5 hours, returned as -8.5.
            if(timeBetween.TotalMinutes > 0)
            {
                int halfHourLaps = (int)Math.Round(timeBetween.TotalMinutes / 30, MidpointRounding.AwayFromZero);
                hours = halfHourLaps / 2.0;
                hours = -hours;
            }

            return hours;
        }
        

        /// <summary>
        /// Looks up the row for each record's date and code, and updates it only when both time
        /// columns are DBNull. Every skipped record is reported as a warning. Returns the total of
        /// rows the updates report.
        /// </summary>
        public int updateMulti(List<string[]> records)
        {
            int updated = 0;
            // The date is put into the SQL text through {0}, while the code stays a positional
            // parameter. Only the first row the reader returns is examined.
            string queryDateStart = 
                @"select [ΚΩΔΙΚΟΣ ΕΡΓΑΖΟΜΕΝΟΥ], ΗΜΕΡΟΜΗΝΙΑ, [ΩΡΑ ΕΙΣΟΔΟΥ Α] , [ΩΡΑ ΕΞΟΔΟΥ Α], [ΤΥΠΟΣ ΗΜΕΡΑΣ], [ΗΜΕΡΑ] from ΚΑΤΑΧΩΡΗΣΗ where ΗΜΕΡΟΜΗΝΙΑ = {0} AND [ΚΩΔΙΚΟΣ ΕΡΓΑΖΟΜΕΝΟΥ] = ?; ";

            string queryDateUPD = 
                @"update ΚΑΤΑΧΩΡΗΣΗ set [ΩΡΑ ΕΙΣΟΔΟΥ Α] = ?, [ΩΡΑ ΕΞΟΔΟΥ Α] = ?, [ΥΠΕΡ ΕΡΓΟΣΤΑΣΙΟΥ] = ?, [ΤΥΠΟΣ ΗΜΕΡΑΣ] = ?  where ΗΜΕΡΟΜΗΝΙΑ = {0} AND [ΚΩΔΙΚΟΣ ΕΡΓΑΖΟΜΕΝΟΥ] = ?; ";

            string command;
            string commandSelect;

            using (OleDbConnection conn = new OleDbConnection(connectionString))
            {
                conn.Open();

                foreach (string[] data in records)
                {
                    
                    // getMSAccessDate from the base class turns the record's date text into the
                    // literal placed in the WHERE clause. The update below builds its WHERE clause
                    // the same way.
                    commandSelect = String.Format(queryDateStart, getMSAccessDate(data[1]));

                    OnMessage(commandSelect, MessageEventArgs.MessageTypes.debug);

                    using (var cmdSelect = new OleDbCommand(commandSelect, conn))
                    {
                        cmdSelect.Parameters.AddWithValue("@code", int.Parse(data[0]));

                        using (var reader = cmdSelect.ExecuteReader())
                        {
                            if(reader.Read())
                            {
                                // A row that already has either time filled is left untouched.
                                if(reader[2] == System.DBNull.Value && reader[3] == System.DBNull.Value)
                                {

                                    double hours = 0;
                                    string xrisi_hmeras = "ΕΡΓΑΣΙΜΗ";

                                    // The day-name column is compared with the Greek name for
                                    // Sunday. A Sunday with times gets an hours value and stays a
                                    // working day, while both times at "00:00" mark it as Sunday.
                                    // On any other day, "00:00" for both marks an absence.
                                    if(reader[5].ToString() == "Κυριακή")
                                    {
                                        if (data[2] == "00:00" && data[3] == "00:00")
                                        {
                                            xrisi_hmeras = "ΚΥΡΙΑΚΗ";
                                        }
                                        else
                                        {
                                            hours = getIperErgostasiou(data[2], data[3]);
                                        }
                                    }
                                    else if (data[2] == "00:00" && data[3] == "00:00")
                                    {
                                        xrisi_hmeras = "ΑΠΟΥΣΙΑ";
                                    }


                                    // Exactly one time at "00:00" is treated as a bad entry. The
                                    // continue leaves both using blocks, which closes the reader
                                    // and its command before the next record.
                                    if((data[2] == "00:00" || data[3] == "00:00") && data[2] != data[3])
                                    {
                                        string m = "Η καταχώρηση με κωδικό εργ. {0} και ημ/νια {1} δεν θα αλλάξει, λάθος καταχώρηση.";
                                        OnMessage(String.Format(m, reader[0], reader[1]), MessageEventArgs.MessageTypes.warning);
                                        continue;
                                    }

                                    string message = "Η καταχώρηση με κωδικό εργ. {0} και ημ/νια {1} θα αλλάξει: Ώρα έναρξης σε {2}, ώρα αποχώρησης σε {3}";
                                    OnMessage(String.Format(message, reader[0], reader[1], data[2], data[3]),MessageEventArgs.MessageTypes.information);
                                    OnMessage(String.Format("Υπάρχουσα εγγραφή: {0} {1} {2} {3}", reader[0].ToString(), reader[1].ToString(), reader[2].ToString(), reader[3].ToString()), MessageEventArgs.MessageTypes.debug);
                                    // Parameters follow the order of the placeholders: start, end,
                                    // hours, day type, then code in the WHERE clause.
                                    command = String.Format(queryDateUPD, getMSAccessDate(data[1]));
                                    OnMessage(command, MessageEventArgs.MessageTypes.debug);

                                    using (OleDbCommand cmd = new OleDbCommand(command, conn))
                                    {
                                        cmd.Parameters.AddWithValue("@start", data[2]);
                                        cmd.Parameters.AddWithValue("@end", data[3]);
                                        cmd.Parameters.AddWithValue("@hours", hours);
                                        cmd.Parameters.AddWithValue("@daytype", xrisi_hmeras);
                                        cmd.Parameters.AddWithValue("@code", int.Parse(data[0]));
                                        updated += cmd.ExecuteNonQuery();
                                    }
                                }
                                else
                                {
                                    string m = "Η καταχώρηση με κωδικό εργ. {0} και ημ/νια {1} δεν θα αλλάξει, έχουν δωθεί ήδη τιμές.";
                                    OnMessage(String.Format(m, reader[0], reader[1]), MessageEventArgs.MessageTypes.warning);
                                }
                            }
                            else
                            {
                                // No row for this date and code exists, so the user is pointed to
                                // the bulk-entry option. This method never inserts.
                                OnMessage(String.Format("Η εγγραφή με κωδ. {0} και ημ/νια {1} δεν υπάρχει στην βάση. Επιλέξτε 'Μαζικές καταχωρήσεις εργασίας' για την ημ/νια.", data[0], data[1]), MessageEventArgs.MessageTypes.warning);
                            }
                        }
                    }

                    
                }

                conn.Close();
            }

            return updated;
        }
        


        public event ITypedMessagingObject.MessageEventHandler Message;

        /// <summary>
        /// Raising is skipped when no handler is attached.
        /// </summary>
        public void OnMessage(string theMessage, MessageEventArgs.MessageTypes theType)
        {
            Message?.Invoke(this, new MessageEventArgs(theMessage, theType));
        }
    }
}
