/*
 * Converts raw frames in two YUV byte layouts into packed images of three bytes per pixel,
 * choosing the layout from a numeric ID. convertBytesIfNeeded is the entry point: IDs 1019 and
 * 1020 go to Yuy2toRgb, 1067 goes to YV12toRGP, and any other ID gets its input back untouched.
 * Both converters apply the same fixed coefficients to each luma and chroma sample, then clamp the
 * result through fixValue. outputWidth and outputHeight let callers size the result, because the
 * 1067 path ignores the dimensions it is given. If an exception escapes a converter's main body,
 * that converter returns a one-byte array.
 */
using System;

namespace iExplorer.Database_Parsing.Photos
{
    class MPYUVConverter
    {
        /// <summary>
        /// This method takes height before width, while both converters take width first, so each
        /// call site below swaps the two arguments. The default case returns the same array object,
        /// not a copy.
        /// </summary>
        public static byte[] convertBytesIfNeeded(byte[] rawByteArrays, uint height, uint width, uint correlationID)
        {
            //all YUV images look like complete garbage,
            //so they need to be converted out of the YUV color scheme
            //into RGB.
            uint CorrelationID = correlationID;
            switch (CorrelationID)
            {

                case 1019:
                    return Yuy2toRgb(width, height, rawByteArrays);

                case 1020:
                    return Yuy2toRgb(width, height, rawByteArrays);

                case 1067: // YV12 color space
                    return YV12toRGP(width, height, rawByteArrays);

                default:
                    return rawByteArrays;
            }
        }



        /// <summary>
        /// Clamps a computed channel to 0..255 and then truncates toward zero: −3.2 gives 0, 300.0
        /// gives 255 and 254.9 gives 254.
        /// </summary>
        private static byte fixValue(double thisInt)
        {
            if (thisInt < 0)
                return (byte)0;
            if (thisInt > 255)
                return (byte)255;
            else
                return (byte)thisInt;
        }

        /// <summary>
        /// For ID 1067 the output is always 720x480, whatever was passed in. This must
        /// stay in step with YV12toRGP. Yuy2toRgb itself uses the dimensions it is given.
        /// </summary>
        public static int outputHeight(uint corID, uint h)
        {
            if (corID == 1067)
                return 480;
            return (int)h;
        }

        public static int outputWidth(uint corID, uint w)
        {
            if (corID == 1067)
                return 720;
            return (int)w;
        }

        /// <summary>
        /// Reads the input as three planes in a row: 720*480 luma bytes, then two chroma planes of
        /// 360*240 bytes each. It writes 720*480*3 = 1,036,800 output bytes in row-major order. The
        /// highest index read is 518,399, so an input shorter than 518,400 bytes throws during the
        /// plane copies and the outer catch returns a one-byte array.
        /// </summary>
        private static byte[] YV12toRGP(uint width, uint height, byte[] rawByteArrays)
        {
            //this color scheme always comes at a fixed 720x480 size
            try
            {
                // The arguments are overwritten here, so callers must size their buffers with
                // outputWidth and outputHeight, not with their own values.
                width = 720;
                height = 480;

                //note, arrays here are indexed as [columnsOfBytes, rowsOfBytes]
	            uint numberOfBytesYplane = (uint)width * (uint)height;
	            // The extra column and row are slack; only indices 0..719 and 0..479 are filled
	            // and read.
	            byte[, ] Y = new byte[width+ 1, height+1];
                for (int outputRow = 0; outputRow <= height -1; outputRow++)
                {
                    for(int outputColumn = 0; outputColumn <= width -1; outputColumn++)
                    {
                        Y[outputColumn, outputRow] = rawByteArrays[outputRow * width + outputColumn];
                    }
                }
                
                //the chroma planes are always half-width, half-height
                byte[, ] U = new byte[((uint)width / 2 + 1), ((uint)height / 2 + 1)];
                for (int outputRow = 0; outputRow <= height / 2 - 1; outputRow++)
                {
                    for (int outputColumn = 0; outputColumn <= width / 2 - 1; outputColumn++)
                    {
                        // The first chroma plane starts right after luma, at offset 345,600, with
                        // 360 bytes per row. For row 2, column 5 the index is 2*720/2 + 5 + 345600
                        // = 346,325.
                        U[outputColumn, outputRow] = rawByteArrays[outputRow * width / 2 + outputColumn + numberOfBytesYplane];
                    }
                }

                byte[, ] V = new byte[(uint)width / 2 + 1, (uint)height / 2 + 1];

                for (int outputRow = 0; outputRow <= height / 2 - 1; outputRow++)
                {
                    for (int outputColumn = 0; outputColumn <= width / 2 - 1; outputColumn++)
                    {
                        // The second chroma plane starts 86,400 bytes later, at 432,000.
                        // width/2*height/2 is evaluated left to right as (360*480)/2, which also
                        // gives 86,400.
                        V[outputColumn, outputRow] = rawByteArrays[(uint)outputRow * (uint)width/ 2 + (uint)outputColumn + (uint)(width * height) + (uint) (width/2 * height/2)];
                    }
                }

                byte[] rgb = new byte[width * height * 3];

                int rgbCursor = 0;


                for (int inputRow = 0; inputRow <= (height - 1); inputRow++)
                {
                    for (int inputColumn = 0; inputColumn <= (width -1); inputColumn++)
                    {
                        try
                        {
                            byte yPixel = Y[inputColumn, inputRow];

                            // A 2x2 block of pixels shares one chroma sample: pixels (4, 2) and
                            // (5, 3) both read chroma entry (2, 1).
                            byte u = U[inputColumn / 2, inputRow / 2];
                            byte v = V[inputColumn / 2, inputRow / 2];


                            // Every byte of the triple starts from the luma term 1.164383*(Y−16).
                            // The first byte adds 2.017232*(U−128); the second subtracts
                            // 0.391762*(U−128) and 0.812968*(V−128); the third adds
                            // 1.596027*(V−128). With Y=235 and U=V=128 each byte comes to
                            // 254.99988, which fixValue truncates to 254; with Y=16 each is 0.
                            rgb[rgbCursor] = fixValue((1.164383 * ((double)yPixel - 16.0)) + 2.017232 * ((double)u - 128.0));
                            rgbCursor++;
                            rgb[rgbCursor] = fixValue((1.164383 * ((double)yPixel - 16.0)) - 0.391762 * ((double)u - 128.0) - 0.812968 * ((double)v - 128.0));
                            rgbCursor++;
                            rgb[rgbCursor] = fixValue((1.164383 * ((double)yPixel - 16.0)) + 1.596027 * ((double)v - 128.0));
                            rgbCursor++;
                        }
                        catch (Exception)
                        {

                        }
                    }
                    
                }

                return rgb;
            }
            catch(Exception)
            {
                // Any escaping failure, such as short input, yields a one-byte array instead of an
                // exception or null.
                return new byte[1];
            }
        }

        /// <summary>
        /// Reads the input in 4-byte groups that each cover two horizontal pixels, ordered chroma
        /// U, luma 1, chroma V, luma 2; both pixels share that U and V. The top half of the rows is
        /// converted into outputPlanar1 and the bottom half into outputPlanar2, each at its row
        /// index within its half. The last loop merges the two halves into RGBbyteArray, which
        /// holds width*height*3 + 1 bytes.
        /// </summary>
        private static byte[] Yuy2toRgb(uint width, uint height, byte[] YUV2byteArray)
        {
            try
            {
                int yPixel1 = 0;
                int yPixel2 = 0;
                int u_pixel = 0;
                int v_pixel = 0;
                byte r1, g1, b1, r2, g2, b2;
                r1 = g1 = b1 = r2 = g2 = b2 = 0;

                UInt32 imageWidthNumberOfPixels, imageHeightNumberOfPixels;
                imageWidthNumberOfPixels = imageHeightNumberOfPixels = 0;

                imageWidthNumberOfPixels = width;
                imageHeightNumberOfPixels = height;

                byte[] outputPlanar1, outputPlanar2, RGBbyteArray;
                // Each half holds height/2 rows of width*3 bytes, which is height*width*3/2 plus
                // one byte. For 640x480 that is 460,801 bytes.
                outputPlanar1 = new byte[(UInt32)((imageHeightNumberOfPixels * imageWidthNumberOfPixels * 3) / 2 + 1)];
                outputPlanar2 = new byte[(UInt32)((imageHeightNumberOfPixels * imageWidthNumberOfPixels * 3) / 2 + 1)];
                RGBbyteArray = new byte[(UInt32)(imageHeightNumberOfPixels * imageWidthNumberOfPixels * 3 + 1)];

                UInt32 yuv2ByteArray_cursorPosition = 0;
                for (UInt32 i1 = 0; i1 <= (imageHeightNumberOfPixels / 2) - 1; i1++)
                {
                    // k moves two pixels at a time. The test k <= width − 2 covers every pair when
                    // width is even; with an odd width such as 5 only pixels 0..3 are converted.
                    for (UInt32 k1 = 0; k1 <= imageWidthNumberOfPixels - 2; k1 += 2)
                    {
                        // Each input pixel takes two bytes. For width 4, row 1 and k=2 the cursor
                        // is 1*4*2 + 2*2 = 12.
                        yuv2ByteArray_cursorPosition = ((i1) * imageWidthNumberOfPixels * 2) + (k1 * 2);

                        // Ends this row once a group would run past the input. The outer loop
                        // still tries later rows, but they stop at once, so a short buffer leaves
                        // the remaining output bytes at zero.
                        if (yuv2ByteArray_cursorPosition + 3 >= YUV2byteArray.Length) break;

                        yPixel1 = YUV2byteArray[yuv2ByteArray_cursorPosition + 1];
                        u_pixel = YUV2byteArray[yuv2ByteArray_cursorPosition];
                        yPixel2 = YUV2byteArray[yuv2ByteArray_cursorPosition + 3];
                        v_pixel = YUV2byteArray[yuv2ByteArray_cursorPosition + 2];

                        r1 = fixValue(1.164383 * ((double)yPixel1 - 16.0) + 2.017232 * ((double)u_pixel - 128.0));
                        g1 = fixValue(1.164383 * ((double)yPixel1 - 16.0) - 0.391762 * ((double)u_pixel - 128.0) - 0.812968 * ((double)v_pixel - 128.0));
                        b1 = fixValue(1.164383 * ((double)yPixel1 - 16.0) + 1.596027 * ((double)v_pixel - 128.0));

                        //same chroma values are used to calculate: 
                        r2 = fixValue(1.164383 * ((double)yPixel2 - 16.0) + 2.017232 * ((double)u_pixel - 128.0));
                        g2 = fixValue(1.164383 * ((double)yPixel2 - 16.0) - 0.391762 * ((double)u_pixel - 128.0) - 0.812968 * ((double)v_pixel - 128.0));
                        b2 = fixValue(1.164383 * ((double)yPixel2 - 16.0) + 1.596027 * ((double)v_pixel - 128.0));

                        //Adding the final pixel quantifications to the output index/cursor, which represents the index slot for each pixel
                        //as a pointer to a byte in the array we have allocated....index 2 = g1, index 3 = b1, etc.
                        outputPlanar1[yuv2ByteArray_cursorPosition * 3 / 2] = r1;
                        outputPlanar1[yuv2ByteArray_cursorPosition * 3 / 2 + 1] = g1;
                        outputPlanar1[yuv2ByteArray_cursorPosition * 3 / 2 + 2] = b1;
                        outputPlanar1[yuv2ByteArray_cursorPosition * 3 / 2 + 3] = r2;
                        outputPlanar1[yuv2ByteArray_cursorPosition * 3 / 2 + 4] = g2;
                        outputPlanar1[yuv2ByteArray_cursorPosition * 3 / 2 + 5] = b2;
                    }
                }

                //This goes through the 2nd half of the image, populating a second array by reading in the YUV2byte image.
                //When both halves are populated, all of the values are dumped
                //into the output array to get the full image
                for (UInt32 i = imageHeightNumberOfPixels / 2; i <= imageHeightNumberOfPixels - 1; i++)
                {
                    for (UInt32 k = 0; k <= imageWidthNumberOfPixels - 2; k += 2)
                    {
                        yuv2ByteArray_cursorPosition = (i) * imageWidthNumberOfPixels * 2 + k * 2;

                        if ((yuv2ByteArray_cursorPosition + 3) >= YUV2byteArray.Length) break;

                        // Subtracting height/2 makes the bottom half start at row 0 of
                        // outputPlanar2, so input row height/2 + j lands at row j there.
                        UInt32 yuv2ByteArray_XY = (i - imageHeightNumberOfPixels / 2) * imageWidthNumberOfPixels * 2 + k * 2;
                        yPixel1 = YUV2byteArray[yuv2ByteArray_cursorPosition + 1];
                        u_pixel = YUV2byteArray[yuv2ByteArray_cursorPosition];
                        yPixel2 = YUV2byteArray[yuv2ByteArray_cursorPosition + 3];
                        v_pixel = YUV2byteArray[yuv2ByteArray_cursorPosition + 2];

                        r1 = fixValue(1.164383 * ((double)yPixel1 - 16.0) + 2.017232 * ((double)u_pixel - 128.0));
                        g1 = fixValue(1.164383 * ((double)yPixel1 - 16.0) - 0.391762 * ((double)u_pixel - 128.0) - 0.812968 * ((double)v_pixel - 128.0));
                        b1 = fixValue(1.164383 * ((double)yPixel1 - 16.0) + 1.596027 * ((double)v_pixel - 128.0));

                        r2 = fixValue(1.164383 * ((double)yPixel2 - 16.0) + 2.017232 * ((double)u_pixel - 128.0));
                        g2 = fixValue(1.164383 * ((double)yPixel2 - 16.0) - 0.391762 * ((double)u_pixel - 128.0) - 0.812968 * ((double)v_pixel - 128.0));
                        b2 = fixValue(1.164383 * ((double)yPixel2 - 16.0) + 1.596027 * ((double)v_pixel - 128.0));

                        outputPlanar2[yuv2ByteArray_XY * 3 / 2] = r1;
                        outputPlanar2[yuv2ByteArray_XY * 3 / 2 + 1] = g1;
                        outputPlanar2[yuv2ByteArray_XY * 3 / 2 + 2] = b1;
                        outputPlanar2[yuv2ByteArray_XY * 3 / 2 + 3] = r2;
                        outputPlanar2[yuv2ByteArray_XY * 3 / 2 + 4] = g2;
                        outputPlanar2[yuv2ByteArray_XY * 3 / 2 + 5] = b2;
                    }
                }

                //Here we interleave the rows of both halves back into
                //the original image order
                for (UInt32 i = 0; i <= imageHeightNumberOfPixels / 2 - 1; i++)
                {
                    // Output row 2i takes row i of the top half, and output row 2i+1 takes row i
                    // of the bottom half. For height 4 the output rows therefore come from input
                    // rows 0, 2, 1, 3.
                    for (UInt32 k = 0; k <= imageWidthNumberOfPixels * 3 - 1; k++)
                    {
                        RGBbyteArray[i * 2 * imageWidthNumberOfPixels * 3 + k] = outputPlanar1[i * imageWidthNumberOfPixels * 3 + k];
                        RGBbyteArray[i * 2 * imageWidthNumberOfPixels * 3 + k + imageWidthNumberOfPixels * 3] = outputPlanar2[i * imageWidthNumberOfPixels * 3 + k];
                    }
                }

                return RGBbyteArray;
            }
            catch(Exception)
            {
                return new byte[1];
            }
        }
    }
}
