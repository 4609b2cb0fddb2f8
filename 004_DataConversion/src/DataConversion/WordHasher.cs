/*
 * Turns a string into a digest string. ComputeHash encodes the message as UTF-16 bytes and passes
 * each whole block to ProcessBlock. It then assembles the leftover bytes, a marker, fill bytes and
 * a length field into a scratch buffer and processes that as one or two final blocks. ProcessBlock
 * mixes each block into a small state array that ComputeHash owns, using four groups of sixteen
 * steps built on FF, GG, HH and II; these all go through Transform, UnsignedAdd and ShiftLeft.
 * Sizes, offsets and constants come from EmbeddedDataReader, and any exception during the work
 * ends in a trace entry and an empty result.
 */
using System;
using System.Text;
using IXMEBEX.Edge.Common.Helpers;

namespace DataConversion
{
    /// <summary>
    /// Every member is static and the only shared field is the logger; the hash state is a local
    /// array created per ComputeHash call and handed to ProcessBlock, so separate calls never share
    /// state.
    /// </summary>
    internal class WordHasher
    {
        /// <summary>
        /// Creating an instance sets nothing up, since all the work is done by static members.
        /// </summary>
        public WordHasher()
        {
        }

        /// <summary>
        /// Used only to trace failures in ComputeHash; its name is looked up in the string table
        /// once, when the type is initialized.
        /// </summary>
        private static readonly AppendedLogger Logger = AppendedLogger.GetLogger(StringTable.GetString(19781));

        /// <summary>
        /// Returns the digest text for Message, or an empty string if anything inside the try
        /// throws. Null and empty input are treated alike: msg stays a zero-filled array whose
        /// length is read from embedded data, so both give the same digest.
        /// </summary>
        public static string ComputeHash(string Message)
        {
            // convert string message to bytes
            var msg = new byte[EmbeddedDataReader.ReadInt32(3936)];
            if (!string.IsNullOrEmpty(Message))
            {
                // Encoding.Unicode is UTF-16 little-endian with two bytes per character, so the
                // byte count used below is twice the character count; changing the encoding
                // changes every digest.
                msg = System.Text.Encoding.Unicode.GetBytes(Message);
            }

            try
            {
                // Inputs at or above a length limit raise OverflowException; the catch below turns
                // it into a trace entry and an empty return, so the caller never sees the
                // exception.
                if (msg.Length >= EmbeddedDataReader.ReadInt32(3940))
                {
                    throw new OverflowException();

                }

                // Number of whole blocks in msg; the integer division drops the tail, which is
                // handled separately through Remain.
                long OldLen = (long)msg.Length / EmbeddedDataReader.ReadInt32(3944);

                //Declarations
                var AA = new long[EmbeddedDataReader.ReadInt32(3948)];
                // Seeds the running state words from embedded values; every block adds into these,
                // so changing any seed changes all output.
                AA[EmbeddedDataReader.ReadInt32(3952)] = EmbeddedDataReader.ReadInt32(3956);
                // The uint cast makes a constant whose int form is negative widen to a positive
                // long below 2^32 instead of sign-extending.
                AA[EmbeddedDataReader.ReadInt32(3960)] = (uint)EmbeddedDataReader.ReadInt32(3964);
                AA[EmbeddedDataReader.ReadInt32(3968)] = (uint)EmbeddedDataReader.ReadInt32(3972);
                AA[EmbeddedDataReader.ReadInt32(3976)] = EmbeddedDataReader.ReadInt32(3980);
                // Byte offset in msg of the next whole block to process.
                long MsgStart = EmbeddedDataReader.ReadInt32(3984);

                // Runs ProcessBlock once per whole block. The counter bounds decide how many
                // blocks run, while MsgStart, advanced by its own embedded stride, decides where
                // each one is read.
                for (long Count = EmbeddedDataReader.ReadInt32(3988); Count <= OldLen - EmbeddedDataReader.ReadInt32(4000); Count += EmbeddedDataReader.ReadInt32(3996))
                {
                    // Mixes the block at MsgStart into AA in place; AA carries over between calls
                    // because each block builds on the state left by the one before.
                    ProcessBlock(ref AA, msg, MsgStart);
                    MsgStart += EmbeddedDataReader.ReadInt32(3992);
                }

                // Scratch buffer for the tail. The leftover bytes, a marker byte, fill bytes and
                // the length field are assembled here and processed as the final block or blocks.
                byte[] Temp = new byte[EmbeddedDataReader.ReadInt32(4004)];

                //Calculate leftover bytes
                long Remain = (long)msg.Length % EmbeddedDataReader.ReadInt32(4008);

                //Transfer leftover bytes
                MsgStart = OldLen * EmbeddedDataReader.ReadInt32(4012);
                // Copies the tail bytes that follow the last whole block to the start of Temp;
                // MsgStart was just reset to the first of those bytes.
                for (long Count = EmbeddedDataReader.ReadInt32(4016); Count <= Remain - EmbeddedDataReader.ReadInt32(4024); Count += EmbeddedDataReader.ReadInt32(4020))
                {
                    // Temp is indexed from zero while msg is read from the tail start.
                    Temp[Count] = msg[MsgStart + Count];
                }
                // Writes a marker byte at index Remain, directly after the copied tail.
                Temp[Remain] = (byte)EmbeddedDataReader.ReadInt32(4028);
                // Writes the fill value into Temp, counting down from an index above Remain to an
                // embedded lower bound; because the start depends on Remain, a longer tail changes
                // which positions get filled.
                for (long Count = Remain + EmbeddedDataReader.ReadInt32(4032); Count >= EmbeddedDataReader.ReadInt32(4044); Count -= EmbeddedDataReader.ReadInt32(4040))
                {
                    Temp[Count] = (byte)EmbeddedDataReader.ReadInt32(4036);
                }


                // When the tail reaches a threshold, Temp is processed as a block by itself and
                // then reset with a fill value. The length field written next therefore goes into
                // a fresh final block instead of over tail bytes.
                if (Remain >= EmbeddedDataReader.ReadInt32(4048))
                {
                    ProcessBlock(ref AA, Temp, EmbeddedDataReader.ReadInt32(4052));
                    for (int data = EmbeddedDataReader.ReadInt32(4056); data <= EmbeddedDataReader.ReadInt32(4068); data += EmbeddedDataReader.ReadInt32(4064))
                    {
                        Temp[data] = (byte)EmbeddedDataReader.ReadInt32(4060);
                    }
                }

                // The length field is msg.Length scaled by an embedded factor, computed in int
                // arithmetic.
                int length = msg.Length * EmbeddedDataReader.ReadInt32(4072);
                // Spreads the length over four Temp bytes, each obtained by dividing out the lower
                // parts and masking; this first store masks without dividing, so it holds the
                // lowest part.
                Temp[EmbeddedDataReader.ReadInt32(4076)] = (byte)(length & EmbeddedDataReader.ReadInt32(4080));
                Temp[EmbeddedDataReader.ReadInt32(4084)] = (byte)(length / EmbeddedDataReader.ReadInt32(4088) & EmbeddedDataReader.ReadInt32(4092));
                Temp[EmbeddedDataReader.ReadInt32(4096)] = (byte)(length / EmbeddedDataReader.ReadInt32(4100) & EmbeddedDataReader.ReadInt32(4104));
                Temp[EmbeddedDataReader.ReadInt32(4108)] = (byte)(length / EmbeddedDataReader.ReadInt32(4112) & EmbeddedDataReader.ReadInt32(4116));
                // Last block; after this call AA holds the finished state.
                ProcessBlock(ref AA, Temp, EmbeddedDataReader.ReadInt32(4120));

                //Convert to a string
                string Tempstr = string.Empty;
                // Receives the bytes of one state word at a time from SplitBytes and is
                // overwritten on each outer pass.
                var temparr = new byte[EmbeddedDataReader.ReadInt32(4124)];

                // Walks the state words and appends each word's bytes in temparr index order, so
                // the byte order of the output follows the embedded indices passed to SplitBytes.
                for (int Count = EmbeddedDataReader.ReadInt32(4128); Count <= EmbeddedDataReader.ReadInt32(4164); Count += EmbeddedDataReader.ReadInt32(4160))
                {
                    SplitBytes(AA[Count], ref temparr[EmbeddedDataReader.ReadInt32(4132)], ref temparr[EmbeddedDataReader.ReadInt32(4136)], ref temparr[EmbeddedDataReader.ReadInt32(4140)], ref temparr[EmbeddedDataReader.ReadInt32(4144)]);

                    for (int AACount = EmbeddedDataReader.ReadInt32(4148); AACount <= EmbeddedDataReader.ReadInt32(4156); AACount += EmbeddedDataReader.ReadInt32(4152))
                    {
                        // Each byte is formatted with a format string from the string table and
                        // appended to the result in order.
                        Tempstr += temparr[AACount].ToString(StringTable.GetString(19776));
                    }
                }

                return Tempstr;
            }
            catch (Exception ex)
            {
                // Any exception from the work above, including the size check and out-of-range
                // indexes, is only traced with its stack trace; execution then falls through to
                // the empty-string return.
                Logger.Trace(() => ex.StackTrace);
            }

            return string.Empty;
        }

        /// <summary>
        /// Mixes one block of Msg, starting at MsgStart, into the state array AA. It copies four
        /// state words into locals, decodes the block into the word array b, runs four groups of
        /// sixteen steps, then adds each local back onto its state word. AA is changed in place, so
        /// the caller sees the new state. Msg must hold every byte the word reads touch past
        /// MsgStart, or an IndexOutOfRangeException is thrown.
        /// </summary>
        private static void ProcessBlock(ref long[] AA, byte[] Msg, long MsgStart)
        {
            long aa = AA[EmbeddedDataReader.ReadInt32(4168)];
            long bb = AA[EmbeddedDataReader.ReadInt32(4172)];
            long cc = AA[EmbeddedDataReader.ReadInt32(4176)];
            long dd = AA[EmbeddedDataReader.ReadInt32(4180)];

            var b = new long[EmbeddedDataReader.ReadInt32(4184)];
            for (int Count = EmbeddedDataReader.ReadInt32(4188); Count <= EmbeddedDataReader.ReadInt32(4212); Count += EmbeddedDataReader.ReadInt32(4208))
            {
                // Builds each word with GetInt. Msg[MsgStart] is passed last, and GetInt ORs that
                // argument in without scaling, so the byte at the lowest position becomes the low
                // bits of the word.
                b[Count] = GetInt(Msg[MsgStart + EmbeddedDataReader.ReadInt32(4192)], Msg[MsgStart + EmbeddedDataReader.ReadInt32(4196)], Msg[MsgStart + EmbeddedDataReader.ReadInt32(4200)], Msg[MsgStart]);
                MsgStart += EmbeddedDataReader.ReadInt32(4204);
            }

            //Do the final computations on the value  
            aa = FF(aa, bb, cc, dd, b[EmbeddedDataReader.ReadInt32(4216)], EmbeddedDataReader.ReadInt32(4220), (uint)EmbeddedDataReader.ReadInt32(4224));
            // The steps rotate through aa, dd, cc and bb, each taking the other three as arguments
            // in shifted order. Every step reads the value the previous step wrote, so reordering
            // steps or swapping arguments changes the result. Each step supplies a word index into
            // b, a shift count and an additive constant.
            dd = FF(dd, aa, bb, cc, b[EmbeddedDataReader.ReadInt32(4228)], EmbeddedDataReader.ReadInt32(4232), (uint)EmbeddedDataReader.ReadInt32(4236));
            cc = FF(cc, dd, aa, bb, b[EmbeddedDataReader.ReadInt32(4240)], EmbeddedDataReader.ReadInt32(4244), EmbeddedDataReader.ReadInt32(4248));
            bb = FF(bb, cc, dd, aa, b[EmbeddedDataReader.ReadInt32(4252)], EmbeddedDataReader.ReadInt32(4256), (uint)EmbeddedDataReader.ReadInt32(4260));
            aa = FF(aa, bb, cc, dd, b[EmbeddedDataReader.ReadInt32(4264)], EmbeddedDataReader.ReadInt32(4268), (uint)EmbeddedDataReader.ReadInt32(4272));
            dd = FF(dd, aa, bb, cc, b[EmbeddedDataReader.ReadInt32(4276)], EmbeddedDataReader.ReadInt32(4280), EmbeddedDataReader.ReadInt32(4284));
            cc = FF(cc, dd, aa, bb, b[EmbeddedDataReader.ReadInt32(4288)], EmbeddedDataReader.ReadInt32(4292), (uint)EmbeddedDataReader.ReadInt32(4296));
            bb = FF(bb, cc, dd, aa, b[EmbeddedDataReader.ReadInt32(4300)], EmbeddedDataReader.ReadInt32(4304), (uint)EmbeddedDataReader.ReadInt32(4308));
            aa = FF(aa, bb, cc, dd, b[EmbeddedDataReader.ReadInt32(4312)], EmbeddedDataReader.ReadInt32(4316), EmbeddedDataReader.ReadInt32(4320));
            dd = FF(dd, aa, bb, cc, b[EmbeddedDataReader.ReadInt32(4324)], EmbeddedDataReader.ReadInt32(4328), (uint)EmbeddedDataReader.ReadInt32(4332));
            cc = FF(cc, dd, aa, bb, b[EmbeddedDataReader.ReadInt32(4336)], EmbeddedDataReader.ReadInt32(4340), (uint)EmbeddedDataReader.ReadInt32(4344));
            bb = FF(bb, cc, dd, aa, b[EmbeddedDataReader.ReadInt32(4348)], EmbeddedDataReader.ReadInt32(4352), (uint)EmbeddedDataReader.ReadInt32(4356));
            aa = FF(aa, bb, cc, dd, b[EmbeddedDataReader.ReadInt32(4360)], EmbeddedDataReader.ReadInt32(4364), EmbeddedDataReader.ReadInt32(4368));
            dd = FF(dd, aa, bb, cc, b[EmbeddedDataReader.ReadInt32(4372)], EmbeddedDataReader.ReadInt32(4376), (uint)EmbeddedDataReader.ReadInt32(4380));
            cc = FF(cc, dd, aa, bb, b[EmbeddedDataReader.ReadInt32(4384)], EmbeddedDataReader.ReadInt32(4388), (uint)EmbeddedDataReader.ReadInt32(4392));
            bb = FF(bb, cc, dd, aa, b[EmbeddedDataReader.ReadInt32(4396)], EmbeddedDataReader.ReadInt32(4400), EmbeddedDataReader.ReadInt32(4404));

            // Second group: the same rotation with GG as the mixing function and its own word
            // order, shifts and constants.
            aa = GG(aa, bb, cc, dd, b[EmbeddedDataReader.ReadInt32(4408)], EmbeddedDataReader.ReadInt32(4412), (uint)EmbeddedDataReader.ReadInt32(4416));
            dd = GG(dd, aa, bb, cc, b[EmbeddedDataReader.ReadInt32(4420)], EmbeddedDataReader.ReadInt32(4424), (uint)EmbeddedDataReader.ReadInt32(4428));
            cc = GG(cc, dd, aa, bb, b[EmbeddedDataReader.ReadInt32(4432)], EmbeddedDataReader.ReadInt32(4436), EmbeddedDataReader.ReadInt32(4440));
            bb = GG(bb, cc, dd, aa, b[EmbeddedDataReader.ReadInt32(4444)], EmbeddedDataReader.ReadInt32(4448), (uint)EmbeddedDataReader.ReadInt32(4452));
            aa = GG(aa, bb, cc, dd, b[EmbeddedDataReader.ReadInt32(4456)], EmbeddedDataReader.ReadInt32(4460), (uint)EmbeddedDataReader.ReadInt32(4464));
            dd = GG(dd, aa, bb, cc, b[EmbeddedDataReader.ReadInt32(4468)], EmbeddedDataReader.ReadInt32(4472), EmbeddedDataReader.ReadInt32(4476));
            cc = GG(cc, dd, aa, bb, b[EmbeddedDataReader.ReadInt32(4480)], EmbeddedDataReader.ReadInt32(4484), (uint)EmbeddedDataReader.ReadInt32(4488));
            bb = GG(bb, cc, dd, aa, b[EmbeddedDataReader.ReadInt32(4492)], EmbeddedDataReader.ReadInt32(4496), (uint)EmbeddedDataReader.ReadInt32(4500));
            aa = GG(aa, bb, cc, dd, b[EmbeddedDataReader.ReadInt32(4504)], EmbeddedDataReader.ReadInt32(4508), EmbeddedDataReader.ReadInt32(4512));
            dd = GG(dd, aa, bb, cc, b[EmbeddedDataReader.ReadInt32(4516)], EmbeddedDataReader.ReadInt32(4520), (uint)EmbeddedDataReader.ReadInt32(4524));
            cc = GG(cc, dd, aa, bb, b[EmbeddedDataReader.ReadInt32(4528)], EmbeddedDataReader.ReadInt32(4532), (uint)EmbeddedDataReader.ReadInt32(4536));
            bb = GG(bb, cc, dd, aa, b[EmbeddedDataReader.ReadInt32(4540)], EmbeddedDataReader.ReadInt32(4544), EmbeddedDataReader.ReadInt32(4548));
            aa = GG(aa, bb, cc, dd, b[EmbeddedDataReader.ReadInt32(4552)], EmbeddedDataReader.ReadInt32(4556), (uint)EmbeddedDataReader.ReadInt32(4560));
            dd = GG(dd, aa, bb, cc, b[EmbeddedDataReader.ReadInt32(4564)], EmbeddedDataReader.ReadInt32(4568), (uint)EmbeddedDataReader.ReadInt32(4572));
            cc = GG(cc, dd, aa, bb, b[EmbeddedDataReader.ReadInt32(4576)], EmbeddedDataReader.ReadInt32(4580), EmbeddedDataReader.ReadInt32(4584));
            bb = GG(bb, cc, dd, aa, b[EmbeddedDataReader.ReadInt32(4588)], EmbeddedDataReader.ReadInt32(4592), (uint)EmbeddedDataReader.ReadInt32(4596));

            // Third group, using HH, the bitwise XOR of three words.
            aa = HH(aa, bb, cc, dd, b[EmbeddedDataReader.ReadInt32(4600)], EmbeddedDataReader.ReadInt32(4604), (uint)EmbeddedDataReader.ReadInt32(4608));
            dd = HH(dd, aa, bb, cc, b[EmbeddedDataReader.ReadInt32(4612)], EmbeddedDataReader.ReadInt32(4616), (uint)EmbeddedDataReader.ReadInt32(4620));
            cc = HH(cc, dd, aa, bb, b[EmbeddedDataReader.ReadInt32(4624)], EmbeddedDataReader.ReadInt32(4628), EmbeddedDataReader.ReadInt32(4632));
            bb = HH(bb, cc, dd, aa, b[EmbeddedDataReader.ReadInt32(4636)], EmbeddedDataReader.ReadInt32(4640), (uint)EmbeddedDataReader.ReadInt32(4644));
            aa = HH(aa, bb, cc, dd, b[EmbeddedDataReader.ReadInt32(4648)], EmbeddedDataReader.ReadInt32(4652), (uint)EmbeddedDataReader.ReadInt32(4656));
            dd = HH(dd, aa, bb, cc, b[EmbeddedDataReader.ReadInt32(4660)], EmbeddedDataReader.ReadInt32(4664), EmbeddedDataReader.ReadInt32(4668));
            cc = HH(cc, dd, aa, bb, b[EmbeddedDataReader.ReadInt32(4672)], EmbeddedDataReader.ReadInt32(4676), (uint)EmbeddedDataReader.ReadInt32(4680));
            bb = HH(bb, cc, dd, aa, b[EmbeddedDataReader.ReadInt32(4684)], EmbeddedDataReader.ReadInt32(4688), (uint)EmbeddedDataReader.ReadInt32(4692));
            aa = HH(aa, bb, cc, dd, b[EmbeddedDataReader.ReadInt32(4696)], EmbeddedDataReader.ReadInt32(4700), EmbeddedDataReader.ReadInt32(4704));
            dd = HH(dd, aa, bb, cc, b[EmbeddedDataReader.ReadInt32(4708)], EmbeddedDataReader.ReadInt32(4712), (uint)EmbeddedDataReader.ReadInt32(4716));
            cc = HH(cc, dd, aa, bb, b[EmbeddedDataReader.ReadInt32(4720)], EmbeddedDataReader.ReadInt32(4724), (uint)EmbeddedDataReader.ReadInt32(4728));
            bb = HH(bb, cc, dd, aa, b[EmbeddedDataReader.ReadInt32(4732)], EmbeddedDataReader.ReadInt32(4736), EmbeddedDataReader.ReadInt32(4740));
            aa = HH(aa, bb, cc, dd, b[EmbeddedDataReader.ReadInt32(4744)], EmbeddedDataReader.ReadInt32(4748), (uint)EmbeddedDataReader.ReadInt32(4752));
            dd = HH(dd, aa, bb, cc, b[EmbeddedDataReader.ReadInt32(4756)], EmbeddedDataReader.ReadInt32(4760), (uint)EmbeddedDataReader.ReadInt32(4764));
            cc = HH(cc, dd, aa, bb, b[EmbeddedDataReader.ReadInt32(4768)], EmbeddedDataReader.ReadInt32(4772), EmbeddedDataReader.ReadInt32(4776));
            bb = HH(bb, cc, dd, aa, b[EmbeddedDataReader.ReadInt32(4780)], EmbeddedDataReader.ReadInt32(4784), (uint)EmbeddedDataReader.ReadInt32(4788));

            // Fourth group, using II.
            aa = II(aa, bb, cc, dd, b[EmbeddedDataReader.ReadInt32(4792)], EmbeddedDataReader.ReadInt32(4796), (uint)EmbeddedDataReader.ReadInt32(4800));
            dd = II(dd, aa, bb, cc, b[EmbeddedDataReader.ReadInt32(4804)], EmbeddedDataReader.ReadInt32(4808), EmbeddedDataReader.ReadInt32(4812));
            cc = II(cc, dd, aa, bb, b[EmbeddedDataReader.ReadInt32(4816)], EmbeddedDataReader.ReadInt32(4820), (uint)EmbeddedDataReader.ReadInt32(4824));
            bb = II(bb, cc, dd, aa, b[EmbeddedDataReader.ReadInt32(4828)], EmbeddedDataReader.ReadInt32(4832), (uint)EmbeddedDataReader.ReadInt32(4836));
            aa = II(aa, bb, cc, dd, b[EmbeddedDataReader.ReadInt32(4840)], EmbeddedDataReader.ReadInt32(4844), EmbeddedDataReader.ReadInt32(4848));
            dd = II(dd, aa, bb, cc, b[EmbeddedDataReader.ReadInt32(4852)], EmbeddedDataReader.ReadInt32(4856), (uint)EmbeddedDataReader.ReadInt32(4860));
            cc = II(cc, dd, aa, bb, b[EmbeddedDataReader.ReadInt32(4864)], EmbeddedDataReader.ReadInt32(4868), (uint)EmbeddedDataReader.ReadInt32(4872));
            bb = II(bb, cc, dd, aa, b[EmbeddedDataReader.ReadInt32(4876)], EmbeddedDataReader.ReadInt32(4880), (uint)EmbeddedDataReader.ReadInt32(4884));
            aa = II(aa, bb, cc, dd, b[EmbeddedDataReader.ReadInt32(4888)], EmbeddedDataReader.ReadInt32(4892), EmbeddedDataReader.ReadInt32(4896));
            dd = II(dd, aa, bb, cc, b[EmbeddedDataReader.ReadInt32(4900)], EmbeddedDataReader.ReadInt32(4904), (uint)EmbeddedDataReader.ReadInt32(4908));
            cc = II(cc, dd, aa, bb, b[EmbeddedDataReader.ReadInt32(4912)], EmbeddedDataReader.ReadInt32(4916), (uint)EmbeddedDataReader.ReadInt32(4920));
            bb = II(bb, cc, dd, aa, b[EmbeddedDataReader.ReadInt32(4924)], EmbeddedDataReader.ReadInt32(4928), EmbeddedDataReader.ReadInt32(4932));
            aa = II(aa, bb, cc, dd, b[EmbeddedDataReader.ReadInt32(4936)], EmbeddedDataReader.ReadInt32(4940), (uint)EmbeddedDataReader.ReadInt32(4944));
            dd = II(dd, aa, bb, cc, b[EmbeddedDataReader.ReadInt32(4948)], EmbeddedDataReader.ReadInt32(4952), (uint)EmbeddedDataReader.ReadInt32(4956));
            cc = II(cc, dd, aa, bb, b[EmbeddedDataReader.ReadInt32(4960)], EmbeddedDataReader.ReadInt32(4964), EmbeddedDataReader.ReadInt32(4968));
            bb = II(bb, cc, dd, aa, b[EmbeddedDataReader.ReadInt32(4972)], EmbeddedDataReader.ReadInt32(4976), (uint)EmbeddedDataReader.ReadInt32(4980));
            // Adds the mixed locals to the state words the block started from, so the state
            // accumulates across blocks instead of being replaced; the write index and read index
            // are separate embedded values.
            AA[EmbeddedDataReader.ReadInt32(4984)] = UnsignedAdd(AA[EmbeddedDataReader.ReadInt32(4988)], aa);
            AA[EmbeddedDataReader.ReadInt32(4992)] = UnsignedAdd(AA[EmbeddedDataReader.ReadInt32(4996)], bb);
            AA[EmbeddedDataReader.ReadInt32(5000)] = UnsignedAdd(AA[EmbeddedDataReader.ReadInt32(5004)], cc);
            AA[EmbeddedDataReader.ReadInt32(5008)] = UnsignedAdd(AA[EmbeddedDataReader.ReadInt32(5012)], dd);
        }

        /// <summary>
        /// Shared step for FF, GG, HH and II. It sums a, q, x and t with UnsignedAdd, applies
        /// ShiftLeft by s to that sum, and only then adds b, so b itself is never shifted: with the
        /// first four summing to S, the result is UnsignedAdd(ShiftLeft(S, s), b).
        /// </summary>
        private static long Transform(long q, long a, long b, long x, int s, long t)
        {
            long data = UnsignedAdd(a, q);
            data = UnsignedAdd(data, x);
            data = UnsignedAdd(data, t);
            data = ShiftLeft(data, s);
            return UnsignedAdd(data, b);
        }

        /// <summary>
        /// Bit select driven by b: where b has a 1 the bit comes from c, otherwise from d. Because
        /// ~ on a long flips all 64 bits, bits above those of the inputs can be set before the
        /// value reaches Transform.
        /// </summary>
        private static long FF(long a, long b, long c, long d, long x, int s, long t)
        {
            long data = b & c;
            long other = ~b & d;
            data |= other;
            return Transform(data, a, b, x, s, t);
        }

        /// <summary>
        /// Bit select driven by d: b's bit where d has a 1, c's bit where d has a 0. With four-bit
        /// values b=1100, c=1010, d=0110 this gives 0100 | 1000 = 1100.
        /// </summary>
        private static long GG(long a, long b, long c, long d, long x, int s, long t)
        {
            long data = b & d;
            long other = c & ~d;
            data |= other;
            return Transform(data, a, b, x, s, t);
        }

        /// <summary>
        /// Per-bit parity: a result bit is 1 when an odd number of b, c and d have it set.
        /// </summary>
        private static long HH(long a, long b, long c, long d, long x, int s, long t)
        {
            long data = b ^ c ^ d;
            return Transform(data, a, b, x, s, t);
        }

        private static long II(long a, long b, long c, long d, long x, int s, long t)
        {
            // Computes c XOR (b OR NOT d); for non-negative inputs ~d is negative, so the value
            // handed to Transform is negative.
            long data = b | ~d;
            data = c ^ data;
            return Transform(data, a, b, x, s, t);
        }

        private static long UnsignedAdd(long a, long b)
        {
            double temp = ToDouble(a) + ToDouble(b);
            if (temp > EmbeddedDataReader.ReadDouble(5116))
            {
                temp -= EmbeddedDataReader.ReadDouble(5124);
            }
            return ToLong(temp);
        }

        private static long ToLong(double value)
        {
            return value <= EmbeddedDataReader.ReadDouble(5132) ? (long)value : (long)(value - EmbeddedDataReader.ReadDouble(5140));
        }

        private static double ToDouble(long value)
        {
            // Values below the Int32 threshold get the Int64 offset added, and all others pass
            // through unchanged.
            return value < EmbeddedDataReader.ReadInt32(5148) ? value + EmbeddedDataReader.ReadInt64(5152) : value;
        }

        /// <summary>
        /// Applies a one-step transform once per loop pass, with the pass count set by shift
        /// together with the embedded start and step. Each pass keeps the bits chosen by a mask and
        /// multiplies them up. It then sets fixed bits in the new value when two tested bits of the
        /// old value are set, so those bits carry over instead of being lost.
        /// </summary>
        private static long ShiftLeft(long MyValue, int shift)
        {
            long data = MyValue;
            for (int Count = EmbeddedDataReader.ReadInt32(5016); Count <= shift; Count += EmbeddedDataReader.ReadInt32(5044))
            {
                long X = data & EmbeddedDataReader.ReadInt32(5020);
                X *= EmbeddedDataReader.ReadInt32(5024);
                if ((data & EmbeddedDataReader.ReadInt32(5028)) != 0)
                {
                    // The uint cast widens the constant to a non-negative long, so the OR cannot
                    // set the sign or upper bits the way a sign-extended negative int would.
                    X |= (uint)EmbeddedDataReader.ReadInt32(5032);
                }
                if ((data & (uint)EmbeddedDataReader.ReadInt32(5036)) != 0)
                {
                    X |= EmbeddedDataReader.ReadInt32(5040);
                }
                data = X;
            }
            return data;
        }

        private static long GetInt(byte b1, byte b2, byte b3, byte b4)
        {
            // Combines four bytes into one word: b1 is masked and scaled highest, b2 and b3 are
            // scaled by their own factors, and b4 goes in unscaled as the low bits.
            long data = (b1 & EmbeddedDataReader.ReadInt32(5048)) * EmbeddedDataReader.ReadInt32(5052) | b2 * EmbeddedDataReader.ReadInt32(5056) | b3 * EmbeddedDataReader.ReadInt32(5060) | b4;
            // The tested bit of b1 is handled separately: if it is set, a fixed bit of the word is
            // ORed in through a uint cast, so it widens without sign extension.
            if ((b1 & EmbeddedDataReader.ReadInt32(5064)) != 0)
            {
                data |= (uint)EmbeddedDataReader.ReadInt32(5068);
            }
            return data;
        }

        private static void SplitBytes(long a, ref byte b1, ref byte b2, ref byte b3, ref byte b4)
        {
            // Each byte is the word masked to one range, divided down and masked again, and the
            // byte cast keeps only the low eight bits; b4 is masked with no division, so it takes
            // the lowest part.
            b1 = (byte)((a & (uint)EmbeddedDataReader.ReadInt32(5072)) / EmbeddedDataReader.ReadInt32(5076) & EmbeddedDataReader.ReadInt32(5080));
            b2 = (byte)((a & EmbeddedDataReader.ReadInt32(5084)) / EmbeddedDataReader.ReadInt32(5088) & EmbeddedDataReader.ReadInt32(5092));
            b3 = (byte)((a & EmbeddedDataReader.ReadInt32(5096)) / EmbeddedDataReader.ReadInt32(5100) & EmbeddedDataReader.ReadInt32(5104));
            b4 = (byte)(a & EmbeddedDataReader.ReadInt32(5108) & EmbeddedDataReader.ReadInt32(5112));
        }
    }
}
