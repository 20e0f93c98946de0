/*
 * Pulls fingerprint minutiae records out of CBEFF byte blobs. It scans each blob for a fixed
 * four-byte signature, then reads big-endian length and count fields at fixed offsets from where
 * that signature starts. GetFmrs does all the parsing: with split on, a record holding two or more
 * views is cut into two single-view records with rewritten header bytes; otherwise the record is
 * copied out whole. GetFingerViews and GetFingerTypes both re-run GetFmrs with its defaults (no
 * truncation, splitting on) and read one header byte from each result. Each read of a blob is
 * bounds-checked by EnsureAvailable, so malformed input ends in an ArgumentException rather than
 * an index error.
 */
using System;
using System.Collections.Generic;
using log4net;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// Holds no state of its own, so one instance can serve any number of calls.
    /// </summary>
    public class FmrExtractor
    {
        /// <summary>
        /// Uses no minutiae truncation and splits multi-view records.
        /// </summary>
        public IList<byte[]> GetFmrs(ICollection<byte[]> cbeffs)
        {
            return GetFmrs(cbeffs, false, true);
        }

        /// <summary>
        /// Null or empty entries are skipped, so the result can be shorter than the input. A
        /// two-view blob can yield two entries, and a blob whose view count byte is zero yields
        /// none when splitting. With truncateMinutae set, each split view keeps at most 50
        /// minutiae.
        /// </summary>
        public IList<byte[]> GetFmrs(ICollection<byte[]> cbeffs, bool truncateMinutae, bool split)
        {
            List<byte[]> fmrs = new List<byte[]>();

            foreach (byte[] fingerprint in cbeffs)
            {
                if (fingerprint != null && fingerprint.Length > 0)
                {
                    int pos = -1;

                    int headerPos = -1;

                    // Finds the first place the signature occurs. The (i + 3) check keeps the
                    // four-byte compare inside the array, so blobs under 4 bytes never match and
                    // throw just below.
                    for (int i = 0; i < fingerprint.Length; i++)
                    {
                        if ((i + 3) < fingerprint.Length)
                        {
                            if (fingerprint[i] == 70 && fingerprint[i + 1] == 77 && fingerprint[i + 2] == 82 && fingerprint[i + 3] == 0)
                            {
                                headerPos = pos = i;
                                break;
                            }
                        }
                    }

                    if (headerPos < 0) throw new System.ArgumentException("CBEFF data does not appear to contain valid fingerprint minutiae records.");

                    // Bytes 8 and 9 of the record are read big-endian as the record's total
                    // length, e.g. 0x01, 0x10 gives 272. This length is used only by the
                    // copy-whole paths.
                    pos += 8;

                    EnsureAvailable(fingerprint, pos, 2);
                    int fingerLength = fingerprint[pos] << 8;
                    pos++;
                    fingerLength += fingerprint[pos];

                    if (split)
                    {
                        // After the reads above, pos is headerPos + 9. Adding 15 lands on record
                        // byte 24, the view count that GetFingerViews later sums. Adding 5 more
                        // lands on byte 29, the first view's minutia count, which is also the byte
                        // rewritten to 50 when truncating.
                        pos += 15;
                        EnsureAvailable(fingerprint, pos, 1);
                        int numViews = fingerprint[pos];
                        pos += 5;
                        EnsureAvailable(fingerprint, pos, 1);
                        int numMinutae = fingerprint[pos];
                        int extraMinutae = 0;

                        // The surplus is kept in extraMinutae so the second view can still be
                        // located past the full original minutiae list; e.g. a count of 62 gives
                        // numMinutae 50 and extraMinutae 12.
                        if (truncateMinutae && numMinutae > 50)
                        {
                            numMinutae = 50;
                            extraMinutae = fingerprint[pos] - 50;
                        }

                        if (numViews > 1)
                        {
                            // The size covers a 26-byte record header, a 4-byte view header, 6
                            // bytes per minutia and 2 trailing bytes that are zeroed below; e.g.
                            // 40 minutiae gives 40 * 6 + 32 = 272 bytes. The copy takes the
                            // leading bytes of the source record, so the first view comes over
                            // unchanged.
                            byte[] fmr1 = new byte[(numMinutae * 6) + 26 + 6];
                            EnsureAvailable(fingerprint, headerPos, fmr1.Length);
                            Buffer.BlockCopy(fingerprint, headerPos, fmr1, 0, fmr1.Length);
                            // Byte 24 becomes 1 so each split record reports one view, and byte 27
                            // is overwritten with a fixed 16.
                            fmr1[24] = 1;
                            fmr1[27] = 16;
                            // Bytes 8 and 9 receive the new length big-endian, so 272 becomes 1
                            // and 16. The largest possible size is 255 * 6 + 32 = 1562, so the
                            // high byte is at most 6 and Convert.ToByte cannot overflow.
                            if (fmr1.Length > 0xff)
                            {
                                fmr1[8] = Convert.ToByte(fmr1.Length >> 8);
                                fmr1[9] = (byte)fmr1.Length;
                            }
                            else
                            {
                                fmr1[8] = 0;
                                fmr1[9] = (byte)fmr1.Length;
                            }
                            if (truncateMinutae && (numMinutae + extraMinutae) > 50)
                            {
                                fmr1[fmr1.Length - 2] = 0;
                                fmr1[fmr1.Length - 1] = 0;
                                fmr1[29] = 50;
                            }
                            fmr1[fmr1.Length - 2] = 0;
                            fmr1[fmr1.Length - 1] = 0;
                            fmrs.Add(fmr1);

                            if (Logger.IsDebugEnabled)
                            {
                                Logger.Debug("--- FMR #1 ---");
                                Logger.Debug("Header Offset .... : " + headerPos);
                                Logger.Debug("Position ......... : " + pos);
                                Logger.Debug("Minutiae Count ... : " + (numMinutae));
                                Logger.Debug("Extra Minutiae ... : " + extraMinutae);
                            }

                            // This points just past the first view's full minutiae list: 26 bytes
                            // of record header, plus 4 bytes of view header, plus 6 bytes times
                            // the original count including any truncated surplus. The two bytes
                            // read there give the length of the block that is then skipped.
                            pos = headerPos + ((numMinutae + extraMinutae) * 6) + 30;
                            EnsureAvailable(fingerprint, pos, 2);
                            int firstExtLength = fingerprint[pos] << 8;
                            firstExtLength += fingerprint[pos + 1];
                            pos += firstExtLength;

                            // Adding 5 lands on the second view's minutia count, so that view's
                            // 4-byte header starts at pos - 3, the offset used by the log line and
                            // the copy below.
                            pos += 5;
                            EnsureAvailable(fingerprint, pos, 1);
                            int numMinutae2 = fingerprint[pos];
                            extraMinutae = 0;
                            if (truncateMinutae && numMinutae2 > 50)
                            {
                                numMinutae2 = 50;
                                extraMinutae = fingerprint[pos] - 50;
                            }

                            if (Logger.IsDebugEnabled)
                            {
                                Logger.Debug("--- FMR #2 ---");
                                Logger.Debug("Header Offset .... : " + headerPos);
                                Logger.Debug("Position ......... : " + (pos - 3));
                                Logger.Debug("Minutiae Count ... : " + (numMinutae2));
                                Logger.Debug("Extra Minutiae ... : " + extraMinutae);
                            }

                            // This record is built from two pieces: the first 26 bytes of the
                            // source record header, then the second view's header and minutiae.
                            // Its last 2 bytes are zeroed and its header bytes patched exactly as
                            // for fmr1.
                            byte[] fmr2 = new byte[(numMinutae2 * 6) + 26 + 6];
                            EnsureAvailable(fingerprint, headerPos, 26);
                            Buffer.BlockCopy(fingerprint, headerPos, fmr2, 0, 26);
                            // This copies from the start of the second view's header: its 4 bytes
                            // and the minutiae.
                            EnsureAvailable(fingerprint, pos - 3, (numMinutae2 * 6) + 4);
                            Buffer.BlockCopy(fingerprint, pos - 3, fmr2, 26, (numMinutae2 * 6) + 4);
                            fmr2[24] = 1;
                            fmr2[27] = 16;
                            if (fmr2.Length > 0xff)
                            {
                                fmr2[8] = Convert.ToByte(fmr2.Length >> 8);
                                fmr2[9] = (byte)fmr2.Length;
                            }
                            else
                            {
                                fmr2[8] = 0;
                                fmr2[9] = (byte)fmr2.Length;
                            }
                            if (truncateMinutae && (numMinutae2 + extraMinutae) > 50)
                            {
                                fmr2[fmr2.Length - 2] = 0;
                                fmr2[fmr2.Length - 1] = 0;
                                fmr2[29] = 50;
                            }
                            fmr2[fmr2.Length - 2] = 0;
                            fmr2[fmr2.Length - 1] = 0;
                            fmrs.Add(fmr2);
                        }
                        else if (numViews == 1)
                        {
                            // A single view is not split; the whole record is copied using its
                            // declared length. A view count of zero matches neither branch and
                            // adds nothing.
                            Logger.Warn("The PIV specification requires a minimum of two fingerprint views to be present on a compliant PIV card. Only one fingerprint view was detected. Proceeding.");
                            EnsureAvailable(fingerprint, headerPos, fingerLength);
                            byte[] fmr = new byte[fingerLength];
                            Buffer.BlockCopy(fingerprint, headerPos, fmr, 0, fmr.Length);
                            fmrs.Add(fmr);
                        }
                    }
                    else
                    {
                        // With split off, every record is copied whole by its declared length,
                        // whatever its view count.
                        EnsureAvailable(fingerprint, headerPos, fingerLength);
                        byte[] fmr = new byte[fingerLength];
                        Buffer.BlockCopy(fingerprint, headerPos, fmr, 0, fmr.Length);
                        fmrs.Add(fmr);
                    }
                }    
            }

            return fmrs;
        }

        /// <summary>
        /// Sums byte 24 over the extracted records; because splitting sets it to 1 in each half, a
        /// two-view blob contributes 1 + 1 = 2. Any exception from GetFmrs propagates.
        /// </summary>
        public int GetFingerViews(ICollection<byte[]> cbeffs)
        {
            int totalViews = 0;
            IList<byte[]> fmrs = GetFmrs(cbeffs);
            foreach (byte[] fmr in fmrs)
            {
                totalViews += fmr[24];
            }
            return totalViews;
        }

        /// <summary>
        /// Returns one entry per extracted record, in GetFmrs order, from byte 26, which is the
        /// first byte of the view header in each record. Codes 1 to 5 map to the right thumb
        /// through little finger, 6 to 10 to the left, and anything else to Unknown.
        /// </summary>
        public FingerTypes[] GetFingerTypes(ICollection<byte[]> cbeffs)
        {
            List<FingerTypes> fingerTypes = new List<FingerTypes>();
            IList<byte[]> fmrs = GetFmrs(cbeffs);
            foreach (byte[] fmr in fmrs)
            {
                switch (fmr[26])
                {
                    case 1:
                        fingerTypes.Add(FingerTypes.RightThumb);
                        break;
                    case 2:
                        fingerTypes.Add(FingerTypes.RightIndex);
                        break;
                    case 3:
                        fingerTypes.Add(FingerTypes.RightMiddle);
                        break;
                    case 4:
                        fingerTypes.Add(FingerTypes.RightRing);
                        break;
                    case 5:
                        fingerTypes.Add(FingerTypes.RightLittle);
                        break;
                    case 6:
                        fingerTypes.Add(FingerTypes.LeftThumb);
                        break;
                    case 7:
                        fingerTypes.Add(FingerTypes.LeftIndex);
                        break;
                    case 8:
                        fingerTypes.Add(FingerTypes.LeftMiddle);
                        break;
                    case 9:
                        fingerTypes.Add(FingerTypes.LeftRing);
                        break;
                    case 10:
                        fingerTypes.Add(FingerTypes.LeftLittle);
                        break;
                    default: //Unknown
                        fingerTypes.Add(FingerTypes.Unknown);
                        break;
                }
            }
            return fingerTypes.ToArray();
        }

        /// <summary>
        /// Writing the test as offset &gt; Length - count avoids the int overflow that offset +
        /// count could hit. Negative values are rejected too, with the same message as a missing
        /// signature.
        /// </summary>
        private static void EnsureAvailable(byte[] data, int offset, int count)
        {
            if (offset < 0 || count < 0 || offset > data.Length - count)
                throw new System.ArgumentException("CBEFF data does not appear to contain valid fingerprint minutiae records.");
        }

        /// <summary>
        /// The logger is fetched from LogManager on each access instead of being cached in a field.
        /// </summary>
        private static ILog Logger
        {
            get
            {
                return LogManager.GetLogger(typeof(FmrExtractor));
            }
        }
    }
}
