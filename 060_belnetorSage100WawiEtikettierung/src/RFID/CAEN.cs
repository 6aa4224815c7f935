/*
 * Writes an SGTIN onto a single RFID tag through a CAEN reader. The caller constructs it with an
 * RFIDFunctions object, calls connectReader, then Write once per label, and finally closeReader.
 * Connect and close failures are wrapped in OfficeLineException and thrown. Write failures are not
 * thrown; they are appended as error 25020 to _RFID.Errors, which the caller has to check. Each
 * successful write raises _RFID.EtikettenBeschrieben.
 */
using System;

using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Shared;
using com.caen.RFIDLibrary;
using belnetor.Sage100.Wawi.Etikettierung.Properties;

namespace belnetor.Sage100.Wawi.Etikettierung.RFID
{
	public class CAEN
	{
		#region fields

		/// <summary>
		/// Created together with the instance; connectReader opens it, and closeReader disconnects
		/// and disposes it.
		/// </summary>
		private CAENRFIDReader _reader = new CAENRFIDReader();

		private const short maxAnzahlEtiketten = 1;
		private RFIDFunctions _RFID;

		private CAENRFIDLogicalSource _sourceOne;
		private CAENRFIDTag _tmpTag;

		private const int TOTACQ = 30;

		public DateTime timeStamps = new DateTime(29);
		public int AcqNum = 0;
		#endregion fields

		public CAEN(RFIDFunctions rfid)
		{
			_RFID = rfid;
		}

		public void connectReader()
		{
			try 
			{
				// Only RS232 and USB are handled; any other Anschluss value leaves the reader
				// unconnected without an error.
				switch (_RFID.Anschluss)
				{
					case RFIDReaderAnschluss.RS232:
						_reader.Connect(CAENRFIDPort.CAENRFID_RS232, _RFID.Port);
						break;

					case RFIDReaderAnschluss.USB:
						_reader.Connect(CAENRFIDPort.CAENRFID_USB, _RFID.Port);
						break;
				}
			}
			catch (CAENRFIDException ex)
			{
				// Only CAENRFIDException is wrapped together with its message; other exception
				// types pass through unchanged.
				var exception = new OfficeLineException(String.Format(
					Resources.ErrRFIDReaderConnect,
					ex.Message));
				TraceLog.LogException(exception);
				throw exception;
			}
		}

		public void closeReader()
		{
			try
			{
				_reader.Disconnect();
				_reader.Dispose();
			}
			catch (CAENRFIDException ex)
			{ 
				var exception = new OfficeLineException(String.Format(
					Resources.ErrRFIDReaderClose,
					ex.Message));
				TraceLog.LogException(exception);
				throw exception;
			}
		}

		public void Write()
		{
			try
			{
				// Tags are inventoried on the reader's first logical source only, which WriteTag
				// also uses afterwards.
				_sourceOne = _reader.GetSources()[0];
				CAENRFIDTag[] SourceTags = _sourceOne.InventoryTag();

				// Exactly one tag must be in the field, so the loop runs once; zero or several
				// tags add error 25020, and nothing is written.
				if (SourceTags.Length == 1)
				{
					for (int tag_counter = 0; tag_counter <= SourceTags.Length - 1; tag_counter++)
					{
						_tmpTag = SourceTags[tag_counter];

						// GetType here is the tag's own method, and its result is passed on as the
						// tag's protocol.
						if (WriteTag(_tmpTag.GetType()))
							_RFID.EtikettenBeschrieben++;

						if (_RFID.Errors.Count > 0) return;
					}
				}
				else if (SourceTags.Length > 1)
					_RFID.Errors.AppendError(25020, Resources.ErrRFIDWriteCountTooMuch);
				else
					_RFID.Errors.AppendError(25020, Resources.ErrRFIDWriteCountTooLess);
			}
			catch (Exception ex)
			{
				// Any failure during inventory or writing is recorded as error 25020 instead of
				// being thrown.
				TraceLog.LogException(ex);
				TraceLog.LogError(Resources.ErrRFIDTagRecognition);
				_RFID.Errors.AppendError(25020, Resources.ErrRFIDTagRecognition);
			}
		}

		private bool WriteTag(CAENRFIDProtocol protocol)
		{
			// BuildSGTIN fills _RFID.SGTIN; if it appended any errors, nothing is written.
			_RFID.BuildSGTIN();

			if (_RFID.Errors.Count > 0)
				return false;

			byte[] data = new byte[_RFID.SGTIN.Length];

			for (int i = 0; i <= (_RFID.SGTIN.Length - 1); i++)
			{
				// Each character becomes one byte holding the low 8 bits of its code point; for
				// example, '3' (U+0033) gives 0x33.
				data[i] = (byte)Char.ConvertToUtf32(_RFID.SGTIN, i);
			}

			try
			{
				// ISO18000-6B and EPC119 write the whole byte array in one call; a protocol not
				// listed writes nothing and still returns true.
				switch (protocol)
				{
					case CAENRFIDProtocol.CAENRFID_PROTOCOL_ISO18000_6B:
						_sourceOne.WriteTagData(_tmpTag, TOTACQ, (short)_RFID.SGTIN.Length, data);
						break;

					case CAENRFIDProtocol.CAENRFID_PROTOCOL_EPC119:
						_sourceOne.WriteTagData(_tmpTag, TOTACQ, (short)_RFID.SGTIN.Length, data);
						break;

					case CAENRFIDProtocol.CAENRFID_PROTOCOL_EPC_C1G2:
						for (int i = 0; i <= (_RFID.SGTIN.Length - 1); i++)
						{
							int retryCounter = 0;
							do
							{
								try
								{
									// Passes half the SGTIN length, for example 12 for a
									// 24-character SGTIN. Setting retryCounter to 100 on success
									// ends the retry loop; each failure counts one attempt, and
									// the 100th failure is rethrown to the outer catch.
									_sourceOne.WriteTagData_EPC_C1G2(_tmpTag, 1, 4, (short)(_RFID.SGTIN.Length / 2), data);
									retryCounter = 100;
								}
								catch (Exception exWrite)
								{
									retryCounter = retryCounter + 1;
									if (retryCounter == 100)
										throw exWrite;

								}
							}
							while (retryCounter < 100);

						}
						break;
				}

				return true;
			}
			catch (Exception ex)
			{
				// A write failure becomes error 25020 carrying the exception message, and false is
				// returned so that Write does not count the tag.
				TraceLog.LogException(ex);
				TraceLog.LogError(Resources.ErrRFIDWriteWithReason);
				_RFID.Errors.AppendError(25020, Resources.ErrRFIDWriteWithReason, ex.Message);
				return false;
			}
		}
	}
}
