/*
 * Reads an animated PNG from a file or an embedded resource and turns each animation frame into a
 * Bitmap. Load and LoadRes verify the signature with APNGHeader, pull chunks with APNGChunk.Read
 * until IEND, and swap each known type for a typed subclass whose constructor parses its fields.
 * Frames are assembled inside that same loop, so chunk order in the file decides which IHDR and
 * which image data each frame gets. Utils supplies big-endian parsing and exact-length reads for
 * the reader, and PNG writes a frame back out with fresh CRCs for GDI+ to decode.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Drawing;
using System.Drawing.Imaging;
using System.Reflection;

namespace NorvoLio.Main
{
    /// <summary>
    /// Big-endian integer parsing and exact-length stream reads, used by the chunk reader and the
    /// typed chunk parsers.
    /// </summary>
    internal class Utils
    {
        /// <summary>
        /// Read a uint (32-bits / 4 bytes) from a stream
        /// </summary>
        /// <param name="buffer">buffer containing the entire stream</param>
        /// <param name="uintLengthInBytes">Length in bytes of the buffer containing the uint</param>
        /// <returns>
        /// Returns the uint (as int on .NET platform)
        /// </returns>
        public static uint ParseUint(byte[] buffer, int uintLengthInBytes)
        {

            // Parses from the start of the buffer; the advanced offset is discarded.
            int offset = 0;
            return ParseUint(buffer, uintLengthInBytes, ref offset);
        }
        /// <summary>
        /// Read a uint (32-bits / 4 bytes) from a stream
        /// </summary>
        /// <param name="buffer">buffer containing the entire stream</param>
        /// <param name="uintLengthInBytes">Length in bytes of the buffer containing the uint</param>
        /// <returns>
        /// Returns the uint (as int on .NET platform)
        /// </returns>
        public static uint ParseUint(byte[] buffer, int uintLengthInBytes, ref int offset)
        {

            uint bufferValue = 0;

            // Four bytes fill a uint; a fifth would need a shift of 32 bits or more.
            if (uintLengthInBytes > 4)
            {
                throw new ArgumentException(string.Format("Function can only be used to parse up to {0} bytes from the buffer", 4));
            }

            if (buffer.Length - offset < uintLengthInBytes)
            {
                throw new ArgumentException(string.Format("buffer is not long enough to extract {0} bytes at offset {1}", 4, offset));
            }

            // Big-endian: the last byte gets shift 0 and each earlier byte 8 more, e.g. bytes 00
            // 00 01 2C give 0x12C = 300.
            for (int i = offset + uintLengthInBytes - 1, powerIndex = 0; i >= offset; i--, powerIndex++)
            {
                bufferValue |= (((uint)buffer[i]) << (8 * powerIndex));
            }
           
            // Advances the caller's offset, so successive calls read consecutive fields.
            offset = offset + uintLengthInBytes;
            return (bufferValue);
        }
        /// <summary>
        /// Read n bytes from a stream (using a buffer to maximize data throughput)
        /// </summary>
        /// <param name="stream">stream to read from</param>
        /// <param name="count">number of bytes to read</param>
        /// <returns>
        /// Returns a byte array containing the bytes read
        /// </returns>
        public static byte[] ReadStream(Stream stream, uint count)
        {

            // Reads from the stream's current position until count bytes are in; a stream that
            // ends first throws EndOfStreamException. count is cast to int, so it must not exceed
            // int.MaxValue.
            byte[] buffer = new byte[count];

            try
            {
                int read = 0;
                // Stream.Read may return fewer bytes than asked for, so this loops until count
                // bytes are in.
                while (read < count)
                {
                    int n = stream.Read(buffer, read, (int)count - read);
                    // Zero means the stream ended before count bytes; throwing here keeps a
                    // truncated file from yielding a zero-filled tail.
                    if (n == 0)
                    {
                        throw new EndOfStreamException();
                    }
                    read += n;
                }
            }
            catch (IOException)
            {
                throw;
            }
            
            return (buffer);
        }
    }

    /// <summary>
    /// Checks the fixed eight-byte signature at the start of the stream.
    /// </summary>
    internal class APNGHeader
    {
        /// <summary>
        /// PNG.ToStream also writes these bytes first, so every rebuilt frame opens with the same
        /// signature.
        /// </summary>
        internal static byte[] expectedSignature = { 137, 80, 78, 71, 13, 10, 26, 10 };
        private byte[] signature;
        public APNGHeader()
        {
            this.signature = null;
        }
        public void Read(Stream stream)
        {
            // A stream that is not readable is rejected before any read.
            if( !stream.CanRead)
            {
                throw new ArgumentException("Stream is not readable");
            }
            try
            {
                this.signature = Utils.ReadStream(stream, 8);
            }
            catch(Exception)
            {
                throw;
            }
            // ReadStream returns exactly 8 bytes or throws; any byte that differs raises
            // ApplicationException.
            if (signature.Length == expectedSignature.Length)
            {
                for (int i = 0; i < expectedSignature.Length; i++)
                {
                    if (expectedSignature[i] != signature[i])
                    {
                        throw new ApplicationException("APNG signature not found.");
                    }
                }
            }else
            {
                throw new ApplicationException("APNG signature not found.");
            }
        }
    }

    /// <summary>
    /// The base ParseData does nothing, so this chunk's data stays as raw bytes.
    /// </summary>
    internal class MENDChunk : APNGChunk
    {
        public new const string NAME = "MEND";
        public MENDChunk(APNGChunk chunk) : base(chunk, NAME)
        {
        }
    }

    internal class TERMChunk : APNGChunk
    {
        public new const string NAME = "TERM";
        private UInt32 terminationAction;
        private UInt32 actionAfterTermination;
        private UInt32 delay;
        private UInt32 iterationMax;
        public TERMChunk(APNGChunk chunk) : base(chunk, NAME)
        {
        }
        /// <summary>
        /// Parses a one-byte first field and, when more data follows, one more one-byte field and
        /// two four-byte fields; the values stay private.
        /// </summary>
        protected override void ParseData(byte[] chunkData)
        {
            int chunkOffset = 0;

            this.terminationAction = Utils.ParseUint(chunkData, 1, ref chunkOffset);

            // A one-byte chunk sets only terminationAction. Longer data must hold all 10 bytes (1
            // + 1 + 4 + 4), or ParseUint throws ArgumentException out of the constructor.
            if (chunkData.Length > 1)
            {
                this.actionAfterTermination = Utils.ParseUint(chunkData, 1, ref chunkOffset);
                this.delay = Utils.ParseUint(chunkData, 4, ref chunkOffset);
                this.iterationMax = Utils.ParseUint(chunkData, 4, ref chunkOffset);
            }
        }
    }

    /// <summary>
    /// Wraps the chunk without parsing its data.
    /// </summary>
    internal class BKGDChunk : APNGChunk
    {
        public new const string NAME = "bKGD";
        public BKGDChunk(APNGChunk chunk)
            : base(chunk, NAME)
        {
        }
    }

    internal class BACKChunk : APNGChunk
    {
        public new const string NAME = "BACK";
        private UInt32 redBackground;
        private UInt32 greenBackground;
        private UInt32 blueBackground;
        private UInt32 mandatoryBackground;
        private UInt32 backgroundImageId;
        private UInt32 backgroundTiling;
        public BACKChunk(APNGChunk chunk)
            : base(chunk, NAME)
        {
        }
        /// <summary>
        /// Three two-byte fields are required (6 bytes). Optional fields follow by length: over 6
        /// reads one byte at offset 6, over 7 two bytes at offset 7, over 9 one byte at offset 9; a
        /// 10-byte chunk fills all six fields.
        /// </summary>
        protected override void ParseData(byte[] chunkData)
        {
            int chunkOffset = 0;

            this.redBackground = Utils.ParseUint(chunkData, 2, ref chunkOffset);
            this.greenBackground = Utils.ParseUint(chunkData, 2, ref chunkOffset);
            this.blueBackground = Utils.ParseUint(chunkData, 2, ref chunkOffset);

            if (chunkData.Length > 6)
            {
                this.mandatoryBackground = Utils.ParseUint(chunkData, 1, ref chunkOffset);
            }
            if (chunkData.Length > 7)
            {
                this.backgroundImageId = Utils.ParseUint(chunkData, 2, ref chunkOffset);
            }
            if (chunkData.Length > 9)
            {
                this.backgroundTiling = Utils.ParseUint(chunkData, 1, ref chunkOffset);
            }
        }
    }

    internal class IHDRChunk : APNGChunk
    {
        public new const string NAME = "IHDR";
        private UInt32 width;
        private UInt32 height;
        private UInt32 bitDepth;
        private UInt32 colorType;
        private UInt32 compressionMethod;
        private UInt32 filterMethod;
        private UInt32 interlaceMethod;
        public IHDRChunk(APNGChunk chunk)
            : base(chunk, NAME)
        {
        }
        /// <summary>
        /// Fixed 13-byte layout: width and height as four-byte big-endian values, then five
        /// one-byte fields. Shorter data throws from ParseUint.
        /// </summary>
        protected override void ParseData(byte[] chunkData)
        {
            int chunkOffset = 0;
            this.width = Utils.ParseUint(chunkData, 4, ref chunkOffset);
            this.height = Utils.ParseUint(chunkData, 4, ref chunkOffset);
            this.bitDepth = Utils.ParseUint(chunkData, 1, ref chunkOffset);
            this.colorType = Utils.ParseUint(chunkData, 1, ref chunkOffset);
            this.compressionMethod = Utils.ParseUint(chunkData, 1, ref chunkOffset);
            this.filterMethod = Utils.ParseUint(chunkData, 1, ref chunkOffset);
            this.interlaceMethod = Utils.ParseUint(chunkData, 1, ref chunkOffset);
        }
    }

    internal class fcTLChunk : APNGChunk
    {
        public new const string NAME = "fcTL";
        public fcTLChunk(APNGChunk chunk)
            : base(chunk, NAME)
        {
        }

        /// <summary>
        /// reference for zero-length IDAT with a preceding fctL
        /// http://fotoforensics.com/tutorial-apng.php
        /// </summary>
        /// <returns>Whether the chunk is empty or not</returns>
        public bool IsEmpty()
        {
            // True only when the chunk had no data bytes at all.
            return this.ChunkLength == 0;
        }
    }

    internal class IENDChunk : APNGChunk
    {
        public new const string NAME = "IEND";

        public IENDChunk(APNGChunk chunk)
            : base(chunk, NAME)
        {
        }
    }

    internal class IDATChunk : APNGChunk
    {
        public new const string NAME = "IDAT";

        public IDATChunk(APNGChunk chunk)
            : base(chunk, NAME)
        {
        }
    }

    /// <summary>
    /// Raw fdAT wrapper. When Load rewraps it as IDAT, the APNGChunk copy constructor sees this
    /// type and trims the data.
    /// </summary>
    internal class fdATChunk : APNGChunk
    {
        public new const string NAME = "fdAT";

        public fdATChunk(APNGChunk chunk)
            : base(chunk, NAME)
        {
        }
    }

    internal class acTLChunk : APNGChunk
    {
        public new const string NAME = "acTL";
        private UInt32 frameWidth;
        private UInt32 frameHeight;
        public acTLChunk(APNGChunk chunk)
            : base(chunk, NAME)
        {
        }
        public UInt32 FrameWidth
        {
            get
            {
                return this.frameWidth;
            }
        }
        public UInt32 FrameHeight
        {
            get
            {
                return this.frameHeight;
            }
        }
        /// <summary>
        /// Reads the first two four-byte fields and stores them as FrameWidth and FrameHeight.
        /// </summary>
        protected override void ParseData(byte[] chunkData)
        {
            int chunkOffset = 0;

            this.frameWidth = Utils.ParseUint(chunkData, 4, ref chunkOffset);
            this.frameHeight = Utils.ParseUint(chunkData, 4, ref chunkOffset);
        }
    }

    /// <summary>
    /// Splits an animated PNG into frames. Each fcTL starts one PNG, which combines the latest
    /// IHDR, that frame's data chunks and the shared IEND.
    /// </summary>
    public class APNG
    {
        /// <summary>
        /// Every chunk read, in file order, each as its typed wrapper when the type is known;
        /// ToString lists their types.
        /// </summary>
        private List<APNGChunk> chunks;
        /// <summary>
        /// Frames in fcTL order: index i of ToBitmap is the frame started by the i-th fcTL.
        /// </summary>
        private List<PNG> pngs;
        /// <summary>
        /// The acTL seen in the current load; a second one aborts loading.
        /// </summary>
        private acTLChunk headerChunk = null;
        /// <summary>
        /// Most recent IHDR. Load and LoadRes do not reset it, so it carries over from an earlier
        /// load until a new IHDR is read.
        /// </summary>
        private IHDRChunk ihdrChunk = null;
        
        /// <summary>
        /// Determines how many embedded PNG frames are contained in this APNG file
        /// </summary>
        public int NumEmbeddedPNG
        {
            get
            {
                // Valid only after Load or LoadRes; before that, pngs is null.
                return this.pngs.Count;
            }
        }

        public Bitmap this[int Index]
        {
            get
            {
                return this.ToBitmap(Index);
            }
        }
        
        /// <summary>
        /// Converts the embedded PNG at the given index to a Bitmap.  Note that the original APNG
        /// may not contain any PNGs at all (use NumembeddedPNG to determine this) or may contain
        /// multiple PNG images
        /// </summary>
        /// <param name="index">Index of the embedded PNG</param>
        /// <returns></returns>
        public Bitmap ToBitmap(int index)
        {
            // A negative index passes this check and throws ArgumentOutOfRangeException from the
            // list indexer.
            if(index >= NumEmbeddedPNG)
            {
                throw new ArgumentException(string.Format("Embedded PNG index must be between 0 and {0}", NumEmbeddedPNG-1));
            }

            // Rebuilds the frame as a PNG stream and decodes it with GDI+; the returned Bitmap
            // belongs to the caller.
            return (Bitmap)Bitmap.FromStream(this.pngs[index].ToStream());
        }

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();

            // One chunk type per line, in the order the chunks were read.
            foreach (APNGChunk chunk in this.chunks)
            {
                sb.AppendLine(chunk.ChunkType);
            }

            return sb.ToString();
        }

        public void Load(string filename)
        {
            // Resets all per-load state except ihdrChunk.
            this.chunks = new List<APNGChunk>();
            this.pngs = new List<PNG>();
            this.headerChunk = null;

            // Closed explicitly after IEND, or when the header or a raw chunk read fails.
            Stream stream = File.OpenRead(filename);
            APNGHeader apngHeader = new APNGHeader();
            try
            {
                apngHeader.Read(stream);
            }catch(Exception)
            {
                stream.Close();
                throw;
            }
            
            APNGChunk apngChunk;
            PNG currentPNG = null;
            // Reads until a chunk of type IEND. A stream that ends first makes ReadStream throw,
            // which is caught below and rethrown after the stream is closed.
            do
            {
                // A fresh untyped chunk on each pass; the switch may replace it with a typed copy
                // before it is stored.
                apngChunk = new APNGChunk();
                
                try
                {
                    apngChunk.Read(stream);
                }
                catch (Exception)
                {
                    stream.Close();
                    throw;
                }

                switch (apngChunk.ChunkType)
                {
                    case acTLChunk.NAME:
                        // A second acTL aborts the whole load, and the lists keep whatever was
                        // added before it.
                        if (headerChunk != null)
                        {
                            stream.Close();
                            throw new ApplicationException( string.Format("Only one chunk of type {0} is allowed", apngChunk.ChunkType) );
                        }
                        headerChunk = new acTLChunk(apngChunk);
                        // The typed wrapper replaces the raw chunk, so chunks holds the parsed
                        // object.
                        apngChunk = headerChunk;
                        break;
                    case MENDChunk.NAME:
                        apngChunk = new MENDChunk(apngChunk);
                        break;
                    case TERMChunk.NAME:
                        apngChunk = new TERMChunk(apngChunk);
                        break;
                    case BACKChunk.NAME:
                        apngChunk = new BACKChunk(apngChunk);
                        break;
                    case BKGDChunk.NAME:
                        apngChunk = new BKGDChunk(apngChunk);
                        break;

                    // png frame chunks
                    case fcTLChunk.NAME:
                        apngChunk = new fcTLChunk(apngChunk);
                        
                        // The frame copies the IHDR reference held at this moment; if no IHDR has
                        // been read yet, it stays null and ToBitmap on that frame later fails.
                        currentPNG = new PNG();
                        currentPNG.FCTL = apngChunk as fcTLChunk;
                        currentPNG.IHDR = this.ihdrChunk;

                        this.pngs.Add(currentPNG);
                        break;
                    case IHDRChunk.NAME:
                        apngChunk = new IHDRChunk(apngChunk);
                        this.ihdrChunk = apngChunk as IHDRChunk;
                        break;
                    case IDATChunk.NAME:
                        apngChunk = new IDATChunk(apngChunk);
                        // Image data before the first fcTL has no frame and is kept only in
                        // chunks.
                        if(currentPNG != null)
                        {
                            // A frame's data may be split over several chunks; each is kept in
                            // order.
                            currentPNG.IDAT.Add(apngChunk as IDATChunk);
                        }
                        break;
                    case fdATChunk.NAME:
                        // Wrapping as fdAT first lets the copy constructor below see where the
                        // data came from and drop the 4-byte sequence number.
                        apngChunk = new fdATChunk(apngChunk);
                        if (currentPNG != null)
                        {
                            apngChunk.ChunkType = IDATChunk.NAME; // substitute for standard IDAT chunk type
                            // Renaming the type to IDAT first lets the IDATChunk constructor's
                            // type check pass. chunks still stores the fdAT wrapper, which now
                            // reports type IDAT.
                            currentPNG.IDAT.Add(new IDATChunk(apngChunk));
                        }
                        break;
                    case IENDChunk.NAME:
                        apngChunk = new IENDChunk(apngChunk);

                        // IEND ends the loop, so every frame created so far, which is every frame,
                        // gets the same IEND object.
                        for (int i = 0; i < pngs.Count; i++)
                        {
                            pngs[i].IEND = apngChunk as IENDChunk;
                        }
                        break;
                }

                // Types not named in the switch skip it and are stored untyped.
                chunks.Add(apngChunk);
            } while (apngChunk.ChunkType != IENDChunk.NAME);
            // Reached only after an IEND chunk; any bytes after it are not read.
            stream.Close();
        }
        /// <summary>
        /// Load the APNG from an embedded resource assembly file
        /// resource example: MyProject.MyFolder.MyFile.png
        /// </summary>
        /// <param name="resourceName"></param>
        public void LoadRes(string resourceName)
        {
            // Same parsing as Load, but the stream comes from this assembly's manifest resources.
            this.chunks = new List<APNGChunk>();
            this.pngs = new List<PNG>();
            this.headerChunk = null;

            //load the PNG from resource assembly
            Stream stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName);

            // The name must match an embedded resource exactly; for an unknown name
            // GetManifestResourceStream gives a null stream.
            APNGHeader apngHeader = new APNGHeader();
            try
            {
                apngHeader.Read(stream);
            }
            catch (Exception)
            {
                stream.Close();
                throw;
            }

            APNGChunk apngChunk;
            PNG currentPNG = null;
            // The loop and switch below match Load case for case, so a change to one belongs in
            // the other.
            do
            {
                apngChunk = new APNGChunk();

                try
                {
                    apngChunk.Read(stream);
                }
                catch (Exception)
                {
                    stream.Close();
                    throw;
                }

                switch (apngChunk.ChunkType)
                {
                    case acTLChunk.NAME:
                        if (headerChunk != null)
                        {
                            stream.Close();
                            throw new ApplicationException(string.Format("Only one chunk of type {0} is allowed", apngChunk.ChunkType));
                        }
                        headerChunk = new acTLChunk(apngChunk);
                        apngChunk = headerChunk;
                        break;
                    case MENDChunk.NAME:
                        apngChunk = new MENDChunk(apngChunk);
                        break;
                    case TERMChunk.NAME:
                        apngChunk = new TERMChunk(apngChunk);
                        break;
                    case BACKChunk.NAME:
                        apngChunk = new BACKChunk(apngChunk);
                        break;
                    case BKGDChunk.NAME:
                        apngChunk = new BKGDChunk(apngChunk);
                        break;

                    // png frame chunks
                    case fcTLChunk.NAME:
                        apngChunk = new fcTLChunk(apngChunk);

                        currentPNG = new PNG();
                        currentPNG.FCTL = apngChunk as fcTLChunk;
                        currentPNG.IHDR = this.ihdrChunk;

                        this.pngs.Add(currentPNG);
                        break;
                    case IHDRChunk.NAME:
                        apngChunk = new IHDRChunk(apngChunk);
                        this.ihdrChunk = apngChunk as IHDRChunk;
                        break;
                    case IDATChunk.NAME:
                        apngChunk = new IDATChunk(apngChunk);
                        if (currentPNG != null)
                        {
                            currentPNG.IDAT.Add(apngChunk as IDATChunk);
                        }
                        break;
                    case fdATChunk.NAME:
                        apngChunk = new fdATChunk(apngChunk);
                        if (currentPNG != null)
                        {
                            apngChunk.ChunkType = IDATChunk.NAME; // substitute for standard IDAT chunk type
                            currentPNG.IDAT.Add(new IDATChunk(apngChunk));
                        }
                        break;
                    case IENDChunk.NAME:
                        apngChunk = new IENDChunk(apngChunk);

                        for (int i = 0; i < pngs.Count; i++)
                        {
                            pngs[i].IEND = apngChunk as IENDChunk;
                        }
                        break;
                }

                chunks.Add(apngChunk);
            } while (apngChunk.ChunkType != IENDChunk.NAME);
            stream.Close();
        }
    }
    /// <summary>
    /// One chunk as read from the stream: big-endian length, four-character type, data and CRC.
    /// The typed chunks above copy a read chunk and parse its data.
    /// </summary>
    internal class APNGChunk
    {
        /// <summary>
        /// Each subclass hides this with its own NAME constant, and the switch in Load uses those.
        /// </summary>
        public const string NAME = "APNGChunk";
        /// <summary>
        /// Set from the stream by Read, or from the data length by the copy constructor.
        /// </summary>
        private uint chunkLength;
        private string chunkType;
        private byte[] chunkData;
        private uint chunkCRC;

        public APNGChunk()
        {
        }

        /// <summary>
        /// Copies chunk, which must be of type expectedType, then parses its data. Image data that
        /// comes from an fdAT chunk loses its leading 4-byte sequence number, so it reads as IDAT.
        /// </summary>
        public APNGChunk(APNGChunk chunk, string expectedType)
        {
            // The type check comes first, so a wrapper never holds a chunk of another type; fdAT
            // data reaches an IDATChunk only after its type has been renamed.
            if (chunk.ChunkType != expectedType)
            {
                throw new ApplicationException(string.Format("Expected a chunk of type {0}, found {1}", expectedType, chunk.ChunkType));
            }
            this.chunkType = chunk.chunkType;
            // The data array is shared with the source chunk by reference, except in the fdAT case
            // below.
            this.chunkData = chunk.chunkData;
            this.chunkCRC = chunk.chunkCRC;
            // e.g. 1004 fdAT data bytes become a 1000-byte array copied from source index 4.
            if (chunk is fdATChunk && expectedType == IDATChunk.NAME)
            {
                this.chunkData = new byte[chunk.chunkData.Length - 4];
                Array.Copy(chunk.chunkData, 4, this.chunkData, 0, this.chunkData.Length);
            }
            // The length follows the possibly trimmed data, so PNG.WriteChunk writes a length that
            // matches its bytes.
            this.chunkLength = (uint)this.chunkData.Length;
            // ParseData is virtual and runs from the base constructor, before any subclass
            // constructor body; the overrides use only the array passed in.
            ParseData(this.chunkData);
        }

        public uint ChunkLength
        {
            get { return this.chunkLength; }
        }

        public string ChunkType
        {
            get { return this.chunkType; }
            // Writable so Load can rename an fdAT chunk to IDAT.
            set { this.chunkType = value; }
        }

        public byte[] ChunkData
        {
            get { return this.chunkData; }
        }

        public uint ChunkCRC
        {
            get { return this.chunkCRC; }
        }

        /// <summary>
        /// Fields in stream order: a 4-byte big-endian length, 4 ASCII type bytes, that many data
        /// bytes and a 4-byte CRC, e.g. a length of 00 00 00 0D is followed by 13 data bytes. The
        /// CRC is stored as read and not checked.
        /// </summary>
        public void Read(Stream stream)
        {
            this.chunkLength = Utils.ParseUint(Utils.ReadStream(stream, 4), 4);
            this.chunkType = Encoding.ASCII.GetString(Utils.ReadStream(stream, 4));
            this.chunkData = Utils.ReadStream(stream, this.chunkLength);
            this.chunkCRC = Utils.ParseUint(Utils.ReadStream(stream, 4), 4);
        }

        /// <summary>
        /// No-op for chunk types whose data stays raw; subclasses override it to read fields.
        /// </summary>
        protected virtual void ParseData(byte[] chunkData)
        {
        }
    }

    /// <summary>
    /// One frame as a still PNG: the signature, then IHDR, the frame's image data chunks and IEND.
    /// </summary>
    internal class PNG
    {
        /// <summary>
        /// CRC-32 table as used by PNG, built on the first call to Crc and kept for all frames.
        /// </summary>
        private static uint[] crcTable;

        /// <summary>
        /// Kept with the frame but not written by ToStream.
        /// </summary>
        public fcTLChunk FCTL;
        /// <summary>
        /// Null when no IHDR came before the frame's fcTL; WriteChunk then throws when it reads the
        /// chunk's data.
        /// </summary>
        public IHDRChunk IHDR;
        /// <summary>
        /// Image data in read order, written back in the same order.
        /// </summary>
        public List<IDATChunk> IDAT = new List<IDATChunk>();
        public IENDChunk IEND;

        /// <summary>
        /// Rewinds to position 0 so the decoder reads from the start. The dimensions come from the
        /// stored IHDR unchanged, since the frame's fcTL is neither written nor applied.
        /// </summary>
        public Stream ToStream()
        {
            MemoryStream stream = new MemoryStream();
            stream.Write(APNGHeader.expectedSignature, 0, APNGHeader.expectedSignature.Length);
            WriteChunk(stream, this.IHDR);
            foreach (IDATChunk idat in this.IDAT)
                WriteChunk(stream, idat);
            WriteChunk(stream, this.IEND);
            stream.Position = 0;
            return stream;
        }

        /// <summary>
        /// Writes length, type, data and a CRC computed over the type and data as written.
        /// </summary>
        private static void WriteChunk(Stream stream, APNGChunk chunk)
        {
            // Type and data go into one array because the CRC covers exactly those bytes and not
            // the length.
            byte[] typeAndData = new byte[4 + chunk.ChunkData.Length];
            // Takes the first four characters of the type as ASCII.
            Encoding.ASCII.GetBytes(chunk.ChunkType, 0, 4, typeAndData, 0);
            Array.Copy(chunk.ChunkData, 0, typeAndData, 4, chunk.ChunkData.Length);
            // The length counts data bytes only, e.g. 13 for an IHDR.
            WriteUint(stream, (uint)chunk.ChunkData.Length);
            stream.Write(typeAndData, 0, typeAndData.Length);
            // The CRC is recomputed rather than reused, so trimmed fdAT data written as IDAT gets
            // a CRC that matches it.
            WriteUint(stream, Crc(typeAndData));
        }

        private static void WriteUint(Stream stream, uint value)
        {
            // Big-endian, most significant byte first, e.g. 300 becomes 00 00 01 2C.
            stream.Write(new byte[] { (byte)(value >> 24), (byte)(value >> 16), (byte)(value >> 8), (byte)value }, 0, 4);
        }

        private static uint Crc(byte[] bytes)
        {
            if (crcTable == null)
            {
                uint[] table = new uint[256];
                for (uint n = 0; n < 256; n++)
                {
                    uint c = n;
                    // Each entry is n put through eight shift steps, XORing the polynomial
                    // whenever the low bit is 1.
                    for (int k = 0; k < 8; k++)
                        c = (c & 1) != 0 ? 0xEDB88320 ^ (c >> 1) : c >> 1;
                    table[n] = c;
                }
                crcTable = table;
            }
            // Starts at all ones, folds in one byte per step through the table, and inverts the
            // result at the end.
            uint crc = 0xFFFFFFFF;
            foreach (byte b in bytes)
                crc = crcTable[(crc ^ b) & 0xFF] ^ (crc >> 8);
            return crc ^ 0xFFFFFFFF;
        }
    }
}
