/*
 * Serializes a PluItem into the byte record a scale expects and supplies the field encoders behind
 * it. encodePluItem converts each field with enCodingToByteArray according to a type selector:
 * packed decimal digits, little-endian integers, or length-prefixed UTF-8 with an optional font
 * byte. The pieces are appended in a fixed order, a two-byte size goes in after the first four
 * bytes, and the first record of a batch gets six leading bytes. Conversion failures are logged
 * through MessageCenter and return zero-filled or empty arrays rather than throwing. No per-record
 * state is kept, so the instance from GetInstance can serve every call.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Collections;
using System.Net.Sockets;

namespace SolnoVio
{
    class FENRATRAScaleSystem
    {
        /// <summary>
        /// Created lazily by GetInstance; only the shared encoder is kept between calls, so one
        /// instance serves every record.
        /// </summary>
        private static FENRATRAScaleSystem objFENRATRAScaleSystem;
        /// <summary>
        /// Each TYPE_ value selects one layout in enCodingToByteArray's switch; a value not listed
        /// there yields an empty array.
        /// </summary>
        public const int TYPE_RECNO = 0b01100100;
        public const int TYPE_RECSIZE = 0b01100101;
        public const int TYPE_STRING = 0b01100110;
        public const int TYPE_DWORD = 0b01100111;
        public const int TYPE_BYTE = 0b01101000;
        public const int TYPE_NUMERIC = 0b01101001;
        public const int TYPE_WORD = 0b01101010;
        public const int TYPE_TEXT = 0b01101011;
        public const int TYPE_LONGTEXT = 0b01101100;
        public const int TYPE_LONGTEXT2 =  0b01101101;
        private const string tag = "FENRATRAScaleSystem";
        public static FENRATRAScaleSystem GetInstance()
        {
            if (objFENRATRAScaleSystem == null) objFENRATRAScaleSystem = new FENRATRAScaleSystem();
            return objFENRATRAScaleSystem;
        }

        /// <summary>
        /// Each field is appended in a fixed order, so a field's position depends only on the
        /// lengths of the fields before it. An empty array from a failed conversion therefore
        /// shifts every later field. isFirstElement adds the batch lead bytes.
        /// </summary>
        public byte[] encodePluItem(PluItem pluItem, bool isFirstElement = false)
        {
            ArrayList arrayList = new ArrayList();
            // PLUNO, GRPNO and TXNO become four bytes each as eight packed decimal digits; their
            // int defaults of -1 pad to "000000-1" and pack as 00 00 00 FF.
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.PLUNO.ToString(), TYPE_RECNO));
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.GRPNO, TYPE_RECNO));
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.TXNO, TYPE_RECNO));
            // Strings are a one-byte length followed by UTF-8 bytes, e.g. "AB" gives 02 41 42; an
            // empty string gives a single zero byte.
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.BLCNO, TYPE_STRING));

            // STATUS goes out as four little-endian bytes, e.g. 300 gives 2C 01 00 00.
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.STATUS, TYPE_DWORD));
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.WTUNIT, TYPE_BYTE));
            // Prices take five bytes, a decimals count then eight packed digits: "12.50" gives 02
            // 00 00 12 50.
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.SLPRC, TYPE_NUMERIC));
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.MAXSLPRC, TYPE_NUMERIC));
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.CSPRC, TYPE_NUMERIC));
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.VIPPRC, TYPE_NUMERIC));

            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.LFMT, TYPE_BYTE));
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.F1F2, TYPE_STRING));
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.ITEMCODE, TYPE_STRING));
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.BCDTYP, TYPE_BYTE));
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.BCDFMT, TYPE_BYTE));
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.TAGNO, TYPE_RECNO));
            // Words are two little-endian bytes, e.g. 1000 gives E8 03, and a -1 default gives FF
            // FF.
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.TARE, TYPE_WORD));
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.QTY, TYPE_WORD));
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.NQTY, TYPE_STRING));
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.VDAY, TYPE_WORD));
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.SDAY, TYPE_WORD));
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.STIM, TYPE_WORD));
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.PDAY, TYPE_WORD));
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.PTIM, TYPE_WORD));
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.TRACESOURCE, TYPE_BYTE));
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.TRCGRP, TYPE_BYTE));
            // Every element must be a boxed byte, because the copy loop at the end unboxes with
            // (byte); adding an int would throw InvalidCastException there. This zero byte sits
            // between the coded fields and the text fields.
            byte field = 0;
            arrayList.Add(field);
            // Text fields start with the font number as one byte, so an unset font of -1 becomes
            // 0xFF.
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.ADDR, TYPE_TEXT, pluItem.INGREFONT));
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.PLUNAME, TYPE_TEXT, pluItem.PLUFONT));
            // Long texts carry a two-byte little-endian length after the font byte; CONTENT below
            // uses the same length but has no font byte.
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.INGRE, TYPE_LONGTEXT, pluItem.INGREFONT));
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.DSC, TYPE_LONGTEXT, pluItem.DSCFONT));
            AddToArrayWithSingleElement(ref arrayList, enCodingToByteArray(pluItem.CONTENT, TYPE_LONGTEXT2));
            // Three fixed bytes, 01 00 00, close the record before its size is inserted.
            field = 1;
            arrayList.Add(field);
            field = 0;
            arrayList.Add(field);
            arrayList.Add(field);
            // The size counts every byte after the four PLUNO bytes, not including the two size
            // bytes themselves. For example, 104 bytes so far gives 100, written as 64 00 at
            // positions 4 and 5. The two inserts must stay in this order so the low byte comes
            // first.
            byte[] btArrayRecsize = enCodingToByteArray(arrayList.Count - 4, TYPE_RECSIZE);
            arrayList.Insert(4, btArrayRecsize[0]);
            arrayList.Insert(5, btArrayRecsize[1]);

            //first element
            if (isFirstElement)
            {
                // Six fixed bytes go in front of the PLUNO only for the first record of a batch,
                // and the size above does not count them.
                arrayList.Insert(0, (byte)0xC5);
                arrayList.Insert(1, (byte)0x25);
                arrayList.Insert(2, (byte)0x1D);
                arrayList.Insert(3, (byte)0xEE);
                arrayList.Insert(4, (byte)0x33);
                arrayList.Insert(5, (byte)0x01);
            }
            // The ArrayList holds boxed values, so each one is unboxed back to a byte in the
            // returned array.
            byte[] bts = new byte[arrayList.Count];
            for (int index = 0; index < arrayList.Count; index++)
            {
                bts[index] = (byte)arrayList[index];
            }

            return bts;
        }

        /// <summary>
        /// Shared encoder for every string layout; GetBytes emits no byte-order mark, so each
        /// length counts only the text bytes.
        /// </summary>
        private System.Text.Encoding utf8 = System.Text.Encoding.UTF8;

        /// <summary>
        /// Each case returns a self-contained byte array for one field. The empty-string shortcuts
        /// return a minimal field of the right shape. Exceptions a case does not catch, including a
        /// null input reaching Equals, fall to the outer catch, are logged and give an empty array,
        /// which leaves the field out of the record. fontno is read only by the two font-carrying
        /// text layouts.
        /// </summary>
        public byte[] enCodingToByteArray(string input, int type, int fontno = -1)
        {
            try
            {
                switch (type)
                {
                    case TYPE_RECNO:
                        try
                        {
                            // Left-pads to eight digits. Longer input skips the padding and then
                            // indexes past the four-byte array, so the catch below returns four
                            // zero bytes.
                            if (input.Length != 8)
                            {
                                int padLength = 8 - input.Length;
                                for (int index = 0; index < padLength; index ++)
                                {
                                    input = '0' + input;
                                }
                            }
                            byte[] btArray = new byte[4];
                            for (int index = 0; index < input.Length; index = index + 2)
                            {
                                // Each digit pair becomes one packed-decimal byte with the tens in
                                // the high nibble: "23" gives 2*16+3 = 0x23, so "00000123" gives
                                // 00 00 01 23.
                                btArray[index / 2] = (byte)(((int.Parse(input.Substring(index, 2))) / 10 * 16) + ((int.Parse(input.Substring(index, 2)) % 10)));
                            }
                            return btArray;
                        }
                        catch (Exception e)
                        {
                            MessageCenter.getInstance().Log(tag, "45--" + e.Message);
                            // A parse failure gives four zero bytes, so the record keeps its
                            // length.
                            return new byte[4];
                        }
                    case TYPE_RECSIZE:
                       // The record size uses the same two-byte little-endian layout as a word.
                       return enCodingToByteArray(input, TYPE_WORD);
                    case TYPE_STRING:
                        if (input.Equals("")) return new byte[1];
                        byte[] bt = utf8.GetBytes(input);
                        byte[] btArrayString = new byte[bt.Length + 1];
                        btArrayString[0] = (byte)(bt.Length);
                        for (int index = 0; index < bt.Length; index++)
                        {
                            btArrayString[index + 1] = bt[index];
                        }
                        return btArrayString;
                    case TYPE_DWORD:
                        // Four little-endian bytes, low byte first; a non-numeric input throws to
                        // the outer catch and yields an empty array.
                        return new byte[] { (byte)(int.Parse(input) & 0xFF), (byte)((int.Parse(input) >> 8) & 0xFF), (byte)((int.Parse(input) >> 16) & 0xFF), (byte)((int.Parse(input) >> 24) & 0xFF) };
                    case TYPE_BYTE:
                        byte[] btArrayByte = new byte[1];
                        if (input.Equals("")) return btArrayByte;
                        try
                        {
                            // The cast keeps only the low eight bits, so 256 gives 0 and -1 gives
                            // 0xFF; a parse failure is caught here and gives one zero byte.
                            btArrayByte[0] = (byte)(int.Parse(input));
                        }catch(Exception e)
                        {
                            MessageCenter.getInstance().Log(tag, "84--" +e.Message);
                            return new byte[1];
                        }
                        return btArrayByte;
                    case TYPE_NUMERIC:
                        // An empty price encodes as zero with two decimals.
                        if (input.Equals("")) return new byte[] { 2, 0, 0, 0, 0 };
                        byte[] btArrayNumber = new byte[5];
                        if (input.Contains("."))
                        {
                            // The first byte is the count of digits after the point: "12.50" gives
                            // 2, and removing the point leaves "1250".
                            btArrayNumber[0] = (byte)(input.Length - 1 - input.IndexOf('.'));
                            input = input.Remove(input.IndexOf('.'), 1);
                        }
                        else
                        {
                            btArrayNumber[0] = 0;
                        }
                        int inputLength = input.Length;
                        // Pads the digits to eight. More than eight digits would index past the
                        // five-byte array and reach the outer catch, giving an empty array.
                        for (int index = 0; index < 8 - inputLength; index++)
                        {
                            input = '0' + input;
                        }
                        for (int index = 0; index < input.Length; index = index + 2)
                        {
                            string digitPair = input.Substring(index, 2);
                            // Packed digits fill bytes 1 to 4 after the decimals count: "00001250"
                            // gives 00 00 12 50.
                            btArrayNumber[index / 2 + 1] = (byte)(((int.Parse(digitPair)) / 10 * 16) + ((int.Parse(digitPair)) % 10));
                        }
                        return btArrayNumber;
                    case TYPE_WORD:
                        byte[] btArrayWord = new byte[2];
                        // Low byte first; values above 65535 keep only their low sixteen bits.
                        btArrayWord[0] = (byte)(int.Parse(input) & 0xFF);
                        btArrayWord[1] = (byte)(int.Parse(input) >> 8);
                        return btArrayWord;
                    case TYPE_TEXT:
                        // An empty text still carries its font byte, followed by a zero length.
                        if (input.Equals("")) return new byte[] { (byte)fontno, 0 };
                        byte[] btArrayText = utf8.GetBytes(input);
                        byte[] btArrayTextResult = new byte[btArrayText.Length + 2];
                        btArrayTextResult[0] = (byte)(fontno);
                        // The one-byte length holds only the low eight bits of the UTF-8 byte
                        // count.
                        btArrayTextResult[1] = (byte)(btArrayText.Length);
                        for (int index = 0; index < btArrayText.Length; index++)
                        {
                            btArrayTextResult[index + 2] = btArrayText[index];
                        }
                        return btArrayTextResult;
                    case TYPE_LONGTEXT:
                        if (input.Equals("")) return new byte[] { (byte)fontno, 0, 0 };
                        byte[] btArrayLongText = utf8.GetBytes(input);
                        byte[] btArrayLongTextResult = new byte[btArrayLongText.Length + 3];
                        btArrayLongTextResult[0] = (byte)(fontno);
                        // Two-byte little-endian length: 300 bytes of UTF-8 give 2C 01.
                        btArrayLongTextResult[1] = (byte)(btArrayLongText.Length & 0xFF);
                        btArrayLongTextResult[2] = (byte)(btArrayLongText.Length >> 8);
                        for (int index = 0; index < btArrayLongText.Length; index++)
                        {
                            btArrayLongTextResult[index + 3] = btArrayLongText[index];
                        }
                        return btArrayLongTextResult;
                    case TYPE_LONGTEXT2:
                        // Same as the long text but with no font byte; an empty input gives a
                        // two-byte zero length.
                        if (input.Equals("")) return new byte[2];
                        byte[] btArrayLongTextNoFont = utf8.GetBytes(input);
                        byte[] btArrayLongTextResultNoFont = new byte[btArrayLongTextNoFont.Length + 2];
                        btArrayLongTextResultNoFont[0] = (byte)(btArrayLongTextNoFont.Length & 0xFF);
                        btArrayLongTextResultNoFont[1] = (byte)(btArrayLongTextNoFont.Length >> 8);
                        for (int index = 0; index < btArrayLongTextNoFont.Length; index++)
                        {
                            btArrayLongTextResultNoFont[index + 2] = btArrayLongTextNoFont[index];
                        }
                        return btArrayLongTextResultNoFont;
                    default:
                        return new byte[] { };
                }
            }
            catch(Exception e)
            {
                MessageCenter.getInstance().Log(tag, "246--" + e.Message);
                return new byte[] { };
            }
        }

        /// <summary>
        /// Integer fields go through their decimal string, so the string cases define every layout.
        /// The font stays at -1, so this overload suits the non-text types.
        /// </summary>
        public byte[] enCodingToByteArray(int input, int type)
        {
            return enCodingToByteArray(input.ToString(), type);
        }

        /// <summary>
        /// Appends the bytes in order, each boxed as a byte, which the final unboxing loop in
        /// encodePluItem relies on.
        /// </summary>
        private void AddToArrayWithSingleElement(ref ArrayList arrayList, byte[] bytes)
        {
            for (int index = 0; index < bytes.Length; index++)
            {
                arrayList.Add(bytes[index]);
            }
        }
    }
}
