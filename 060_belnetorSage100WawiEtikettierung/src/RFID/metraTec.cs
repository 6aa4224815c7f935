/*
 * Writes an SGTIN as the EPC of a single UHF tag through a DeskID_UHF reader and checks the result
 * by reading the tag back. connectReader must run first, because it creates the reader and hooks
 * the DataReadEvent handler that fills _tags. Each readTag clears _tags and triggers a read, and
 * the handler stores the EPC of each new tag in _sgtinTag. Write then compares that EPC with
 * _RFID.SGTIN to decide whether it has to write, whether a write succeeded, and when it should
 * give up.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using UHFdevices;
using System.Media;

using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Shared;
using com.caen.RFIDLibrary;
using belnetor.Sage100.Wawi.Etikettierung.Properties;

using System.IO.Ports;


namespace belnetor.Sage100.Wawi.Etikettierung.RFID
{
	public class metraTec
	{
		#region fields
				
		private const short maxAnzahlEtiketten = 1;
		private RFIDFunctions _RFID;

		private DeskID_UHF _readerUHF;
		/// <summary>
		/// Holds the tags reported during one readTag call; _sgtinTag holds the EPC of the last tag
		/// added.
		/// </summary>
		private List<RfidTag> _tags;
		
		private string _sgtinTag;

		#endregion fields

		
		public metraTec(RFIDFunctions rfid)
		{
			_RFID = rfid;			
			_tags = new List<RfidTag>();
		}

		

		/// <summary>
		/// Called by the reader for each read, and hands the tag on to readTagIntern.
		/// </summary>
		private void _readerUHF_DataReadEvent(object sender, EventArgs e)
		{
			readTagIntern();
		}

		public void Write()
		{
			try
			{
				readTag();

				// A missing tag is recorded only as a warning, which stops Write without writing
				// anything.
				if (_RFID.Errors.NumberOfWarnings > 0)
					return;

				// A tag that already carries this SGTIN is neither written nor counted.
				if (_RFID.SGTIN == _sgtinTag)
					return;
								
				initSGTIN();

				int intCounter = 0;

				// Runs up to 100 write-and-reread attempts; a match sets intCounter to 100, so the
				// tag is counted once and the loop ends.
				do
				{
					writeTag();


					try
					{
						readTag();
					}
					catch (Exception ex)
					{
						TraceLog.LogException(ex);
						throw;
					}

					if (_RFID.SGTIN == _sgtinTag)
						intCounter = 100;
					else
					{
						intCounter++;
					}


					if (_RFID.SGTIN == _sgtinTag)
					{
						_RFID.EtikettenBeschrieben++;
						SystemSounds.Beep.Play();
					}

					// After 100 rereads that do not match, an error sound plays and Write throws.
					if (intCounter >= 100 && _RFID.SGTIN != _sgtinTag)
					{
						SystemSounds.Hand.Play();
						TraceLog.LogException(new OfficeLineException(Resources.ErrRFIDWrite));
						throw new OfficeLineException(Resources.ErrRFIDWrite);
					}

				} while (intCounter < 100);

				
			}
			catch (Exception ex)
			{
				// Every failure, including too many tags, is logged and passed on to the caller.
				TraceLog.LogException(ex);
				throw;
			}
		}

		public void connectReader()
		{
			try
			{
				// The event handler is attached before the RF field is switched on.
				_readerUHF = new DeskID_UHF(_RFID.Port, "ETSI");
				_readerUHF.DataReadEvent += _readerUHF_DataReadEvent;
				_readerUHF.RFFieldEnabled(true);
			}
			catch (Exception ex)
			{
				TraceLog.LogException(new OfficeLineException(String.Format(Resources.ErrRFIDReaderConnect, ex.Message)));
				throw new OfficeLineException(String.Format(Resources.ErrRFIDReaderConnect, ex.Message));
			}
		}

		public void closeReader()
		{
			try
			{
				// Calling closeReader before connectReader does nothing.
				if (_readerUHF == null) return;

				_readerUHF.Dispose();
			}
			catch (Exception)
			{
				TraceLog.LogException(new OfficeLineException(Resources.ErrRFIDReaderClose));
				throw new OfficeLineException(Resources.ErrRFIDReaderClose);
			}
		}

		private void readTag()
		{ 
			// A fresh list ensures that only tags reported during this read are counted.
			_tags = new List<RfidTag>();
			_readerUHF.ReadDataFromTag("TID", 0, 2, false, false);

			// Zero tags only adds a warning, while more than one tag throws.
			if (_tags.Count() < 1)
			{
				_RFID.Errors.AppendWarning(25020, Resources.ErrRFIDWriteCountTooLess);
                TraceLog.LogWarning(Resources.ErrRFIDWriteCountTooLess);
			}
			if (_tags.Count > 1)
			{
				TraceLog.LogException(new OfficeLineException(Resources.ErrRFIDWriteCountTooMuch));
				throw new OfficeLineException(Resources.ErrRFIDWriteCountTooMuch);
			}
		}

		private void readTagIntern()
		{
			try
			{
				RfidTag tag = _readerUHF.FetchNextTagRead();
				// Skips a tag already in _tags, as decided by RfidTag equality, so a repeated
				// report does not count as a second tag.
				if (!_tags.Contains(tag))
				{
					_tags.Add(tag);
					_sgtinTag = tag.EPC;
				}
			}
			catch (Exception ex)
			{
				// Errors from fetching a tag are logged only, because this runs inside the
				// reader's event.
				TraceLog.LogException(ex);
			}
		}

		private void initSGTIN()
		{
			try
			{
				_RFID.BuildSGTIN();
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		private void writeTag()
		{
			try
			{
				// Exceptions here are logged only, so a failed write shows up only when Write
				// rereads the tag and finds a mismatch.
				_readerUHF.WriteDataOnTag("EPC", _RFID.SGTIN, 2, false, true);
				_readerUHF.FetchNextTagWritten();				
				_readerUHF.EmptyWrittenTagQueue();
								
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
			}
		}

		
	}
}
