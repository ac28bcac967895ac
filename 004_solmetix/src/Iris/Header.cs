/*
 * Defines the binary body layouts of a request/reply protocol, each class extending HDR, plus a
 * small VideoPackage holder. Each message's Read first lets HDR write the header, then copies its
 * own fields into the caller's buffer in a fixed order and returns the bytes written. Multi-byte
 * integers go out big-endian. Every write stops at the first field that no longer fits the count
 * bound. Only the four ACK classes also have Write, which first lets HDR parse the header and then
 * decodes the following bytes back into the fields in the same order. Length reports header bytes
 * plus body bytes, and for the two JSON replies it grows with the stored JSON.
 */
using System;
using System.Linq;
using System.Text;
using System.Security.Authentication;

namespace solmetix.Iris {
    /// <summary>
    /// Probe request body, which is only ever serialized: Read writes its seven fields after the
    /// header and there is no Write. Integer fields are emitted big-endian and byte arrays are
    /// copied exactly at their allocated lengths.
    /// </summary>
    public class LITE_PROBE : HDR {

        /// <summary>
        /// 36 = version 4 + dev_id 2 + feat_flag 1 + res1 1 + signature 4 + sha1_username 20 +
        /// oem_id 4. It must stay equal to what Read emits, which depends on the array lengths set
        /// in the constructor.
        /// </summary>
        public const int SIZE = 36; //sizeof(LITE_PROBE) - sizeof(MSG_HDR_T)

        public uint version; /* Lite Version */
        public UInt16 dev_id; /* 設備ID；保留用途,暫不使用 */
        public byte feat_flag; /* 1:Lite ; 2: Web ; 保留用途,暫不使用 */
        /// <summary>
        /// Read copies this array at whatever length it has, so assigning an array of another
        /// length shifts every later field on the wire.
        /// </summary>
        public byte[] res1;
        public uint signature; /* 檢驗標示 */
        /// <summary>
        /// Twenty bytes, the width of a SHA-1 digest. Read copies the array as it stands, so any
        /// unused bytes go out as zero.
        /// </summary>
        public byte[] sha1_username;
        public uint oem_id;

        /// <summary>
        /// Only the arrays need allocating here; the integer fields keep their default of zero
        /// until the caller sets them.
        /// </summary>
        public LITE_PROBE() {
            res1 = new byte[1];
            sha1_username = new byte[20];
        }

        /// <summary>
        /// base.Length is the header size from HDR, so the total is the header plus the fixed
        /// 36-byte body.
        /// </summary>
        public override long Length {
            get { return base.Length + SIZE; }
        }

        /// <summary>
        /// Despite the name, data flows from this object into buffer, the way Stream.Read fills a
        /// caller's array. The header goes first at offset, and the fields follow directly after
        /// it.
        /// </summary>
        public override int Read(byte[] buffer, int offset, int count) {
            // ret is the absolute write position; it moves past the header and then past each
            // field as it is copied.
            int ret = offset;
            ret = ret + base.Read(buffer, offset, count);
            // The bound is taken after the header, so count limits only the body bytes written
            // past the header.
            int max = ret + count;
            byte[] b = null;
            // The loop index selects the field, and the case order is the wire order, so
            // reordering cases changes the format the peer receives.
            for (int i = 0; i < 7; i++) {
                switch (i) {
                    case 0: {
                            b = BitConverter.GetBytes(version);
                            // BitConverter yields host byte order; reversing on little-endian
                            // hosts gives big-endian. For example, version 0x00010203 goes out as
                            // 00 01 02 03.
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 1: {
                            b = BitConverter.GetBytes(dev_id);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 2: {
                            b = new byte[1];
                            b[0] = feat_flag;
                            break;
                        }
                    case 3: {
                            b = res1;
                            break;
                        }
                    case 4: {
                            b = BitConverter.GetBytes(signature);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 5: {
                            b = sha1_username;
                            break;
                        }
                    case 6: {
                            b = BitConverter.GetBytes(oem_id);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                }
                // Fields are never split. Writing stops at the first field that does not fit, and
                // later, smaller fields are skipped too. With count 30, the first five fields take
                // 12 bytes, then sha1_username would reach 32, so the body ends at 12 bytes.
                if (ret + b.Length > max) { break; }
                Array.Copy(b, 0, buffer, ret, b.Length);
                ret += b.Length;
            }
            // This is the byte count from offset, header included, not the end position.
            return ret - offset;
        }

    }

    /// <summary>
    /// Probe reply body. Read serializes it and Write parses it, using the same ten-field order, so
    /// both must change together.
    /// </summary>
    public class LITE_PROBE_ACK : HDR {

        /// <summary>
        /// The sum is 4 + 2 + 1 + 1 + 64 + 16 + 4 + 32 + 2 + 6 = 132 bytes. It has to match the
        /// array sizes allocated in the constructor, since Read and Write use the arrays' real
        /// lengths.
        /// </summary>
        public const int SIZE = sizeof(uint) // unit oem_id  /* OEM识别码 */
                                + sizeof(ushort) // UInt16 dev_id  /* 設備ID */
                                + sizeof(byte) // byte max_enc_level  /* 最大支援的加密長度，目前無使用 */
                                + sizeof(byte) // byte pw_requested  /* 是否需要密碼，0:無需密碼，1:需要輸入密碼 */
                                + servernameLen * sizeof(byte) // byte[] servername;
                                + 16 * sizeof(byte) // byte[] srv_uid
                                + sizeof(uint) // uint signature  /* 檢驗標示 */
                                + 32 * sizeof(byte) //byte[] plugin_bitmap  /* 內掛功能Bitmap */
                                + sizeof(ushort) //UInt16 netdev_type  /* 網路類型 */
                                + 6 * sizeof(byte); //byte[] phyaddr  /* MAC 位址 */
        
        /// <summary>
        /// This constant is used both in SIZE and in the servername allocation, so changing it
        /// moves every field after servername on the wire.
        /// </summary>
        public const int servernameLen = 64;

        public uint oem_id;
        public UInt16 dev_id;
        public byte max_enc_level;
        public byte pw_requested;
        /// <summary>
        /// A fixed 64-byte field. Write overwrites it in full from the wire and does no terminator
        /// handling.
        /// </summary>
        public byte[] servername;
        public byte[] srv_uid;
        public uint signature;
        public byte[] plugin_bitmap;
        public UInt16 netdev_type;
        public byte[] phyaddr;

        /// <summary>
        /// These allocations fix the widths of the four array fields, and Write relies on them for
        /// how many bytes to take from the buffer.
        /// </summary>
        public LITE_PROBE_ACK() {
            servername = new byte[servernameLen];
            srv_uid = new byte[16];
            plugin_bitmap = new byte[32];
            phyaddr = new byte[6];
        }

        /// <summary>
        /// The header plus the fixed 132-byte body.
        /// </summary>
        public override long Length {
            get { return base.Length + SIZE; }
        }

        /// <summary>
        /// Serializes the header, then the ten fields big-endian. It returns the bytes written from
        /// offset, and stops at the first field that would pass ret + count.
        /// </summary>
        public override int Read(byte[] buffer, int offset, int count) {
            int ret = offset;
            ret += base.Read(buffer, offset, count);
            // As in the probe request, count bounds only the bytes after the header.
            int max = ret + count;
            byte[] b = null;
            for (int i = 0; i < 10; i++) {
                switch (i) {
                    case 0: {
                            b = BitConverter.GetBytes(oem_id);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 1: {
                            b = BitConverter.GetBytes(dev_id);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 2: {
                            b = new byte[1];
                            b[0] = max_enc_level;
                            break;
                        }
                    case 3: {
                            b = new byte[1];
                            b[0] = pw_requested;
                            break;
                        }
                    case 4: {
                            b = servername;
                            break;
                        }
                    case 5: {
                            b = srv_uid;
                            break;
                        }
                    case 6: {
                            b = BitConverter.GetBytes(signature);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 7: {
                            b = plugin_bitmap;
                            break;
                        }
                    case 8: {
                            b = BitConverter.GetBytes(netdev_type);
                            if (BitConverter.IsLittleEndian) {  Array.Reverse(b); }
                            break;
                        }
                    case 9: {
                            b = phyaddr;
                            break;
                        }
                }
                // This is the same no-partial-field rule as in Read elsewhere; later fields are
                // dropped once one does not fit.
                if (ret + b.Length > max) { break; }
                Array.Copy(b, 0, buffer, ret, b.Length);
                ret += b.Length;
            }
            return ret - offset;
        }

        /// <summary>
        /// Parses a received reply. HDR parses the header first, and the body is then read field by
        /// field from just past it. Any field cut off by the bound keeps its previous value, so a
        /// short buffer silently leaves stale data.
        /// </summary>
        public override void Write(byte[] buffer, int offset, int count) {
            base.Write(buffer, offset, count);
            // base.Length is HDR's own size, not this class's override, which would also include
            // the body. So the body is taken to start right after the header.
            int ret = offset + (int)base.Length;
            // count bounds the body bytes after the header, matching the bound Read uses.
            int max = ret + count;
            int len = 0;
            byte[] b = null;
            // The first switch gives each field's width and the second stores the decoded value.
            // Both must map indices to the same fields as Read does.
            for (int i = 0; i < 10; i++) {
                switch (i) {
                    case 0: 
                    case 6: {
                            // Cases 0 and 6 are oem_id and signature, the two 32-bit fields.
                            len = 4; // sizeof(UInt32);
                            break;
                        }
                    // Cases 1 and 8 are dev_id and netdev_type, the two 16-bit fields.
                    case 1: 
                    case 8: {
                            len = 2; // sizeof(UInt16);
                            break;
                        }
                    case 2: 
                    case 3: {
                            len = 1; // sizeof(byte);
                            break;
                        }
                    // Array field widths come from the arrays' current lengths, which are 64, 16,
                    // 32 and 6 as allocated in the constructor.
                    case 4: {
                            len = (int)servername.Length;
                            break;
                        }
                    case 5: {
                            len = (int)srv_uid.Length;
                            break;
                        }
                    case 7: {
                            len = (int)plugin_bitmap.Length;
                            break;
                        }
                    case 9: {
                            len = (int)phyaddr.Length;
                            break;
                        }
                }
                // This check runs before any copy, so a truncated buffer never yields a partially
                // filled field.
                if (ret + len > max) { break; }
                b = new byte[len];
                Array.Copy(buffer, ret, b, 0, len);
                ret += len;
                switch (i) {
                    case 0: {
                            // Big-endian wire bytes are reversed back to host order before
                            // conversion. For example, 00 00 01 00 becomes 256.
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            oem_id = BitConverter.ToUInt32(b, 0);
                            break;
                        }
                    case 1: {
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            dev_id = BitConverter.ToUInt16(b, 0);
                            break;
                        }
                    case 2: {
                            max_enc_level = b[0];
                            break;
                        }
                    case 3: {
                            pw_requested = b[0];
                            break;
                        }
                    case 4: {
                            // Copying into the existing array, rather than assigning b, keeps the
                            // same array instance that other code may hold.
                            Array.Copy(b, 0, servername, 0, len);
                            break;
                        }
                    case 5: {
                            Array.Copy(b, 0, srv_uid, 0, len);
                            break;
                        }
                    case 6: {
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            signature = BitConverter.ToUInt32(b, 0); 
                            break;
                        }
                    case 7: {
                            Array.Copy(b, 0, plugin_bitmap, 0, len);
                            break;
                        }
                    case 8: {
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            netdev_type = BitConverter.ToUInt16(b, 0); 
                            break;
                        }
                    case 9: {
                            Array.Copy(b, 0, phyaddr, 0, len);
                            break;
                        }
                }
            }
        }
                                
    }

    /// <summary>
    /// Authentication request body, which is only serialized. Its twelve fields run in this order:
    /// the digest, two resolutions, the signature, two feature words, dev_id, two flag bytes and a
    /// 32-byte name.
    /// </summary>
    public class LITE_AUTH : HDR {

        /// <summary>
        /// Length returns this constant instead of summing what Read writes. The resolution widths
        /// depend on the GetBytes overload chosen for the types of w and h, so SIZE only matches
        /// Read while those widths add up to it.
        /// </summary>
        const int SIZE = 76; // sha1_auth(20) + video resolutions + signature + cli_feat_opt + cli_feat_must + dev_id + using_srv_res + option + name(32)

        public byte[] sha1_auth;
        /// <summary>
        /// Read emits w then h for this resolution, and then w then h for small_screen_res.
        /// </summary>
        public REQ_VIDEO_RES req_video_res;
        public REQ_VIDEO_RES small_screen_res;
        public uint signature;

        public uint cli_feat_opt;
        public uint cli_feat_must;
        public UInt16 dev_id;

        public byte using_srv_res;
        public byte option;
        public byte[] name;

        /// <summary>
        /// The resolution objects are created here, so Read can dereference them without null
        /// checks.
        /// </summary>
        public LITE_AUTH() {
            sha1_auth = new byte[20];
            req_video_res = new REQ_VIDEO_RES();
            small_screen_res = new REQ_VIDEO_RES();
            name = new byte[32];
        }

        public override long Length {
            get { return base.Length + SIZE; }
        }

        /// <summary>
        /// Writes the header, then the twelve fields, and stops at the first one past ret + count.
        /// It returns the bytes written from offset, header included.
        /// </summary>
        public override int Read(byte[] buffer, int offset, int count) {
            int ret = offset;
            ret += base.Read(buffer, offset, count);
            int max = ret + count;
            byte[] b = null;
            for (int i = 0; i < 12; i++) {
                switch (i) {
                    case 0: {
                            b = sha1_auth;
                            break;
                        }
                    case 1: {
                            // The GetBytes overload, and therefore the field width, follows the
                            // declared type of w.
                            b = BitConverter.GetBytes(req_video_res.w);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 2: {
                            b = BitConverter.GetBytes(req_video_res.h);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 3: {
                            b = BitConverter.GetBytes(small_screen_res.w);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 4: {
                            b = BitConverter.GetBytes(small_screen_res.h);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 5: {
                            b = BitConverter.GetBytes(signature);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 6: {
                            b = BitConverter.GetBytes(cli_feat_opt);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 7: {
                            b = BitConverter.GetBytes(cli_feat_must);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 8: {
                            b = BitConverter.GetBytes(dev_id);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 9: {
                            b = new byte[1];
                            b[0] = using_srv_res;
                            break;
                        }
                    case 10: {
                            b = new byte[1];
                            b[0] = option;
                            break;
                        }
                    case 11: {
                            // name goes out as all 32 allocated bytes, whatever text it holds.
                            b = name;
                            break;
                        }

                }
                // The no-partial-field rule applies here: name is dropped entirely if it does not
                // fit whole.
                if (ret + b.Length > max) { break; }
                Array.Copy(b, 0, buffer, ret, b.Length);
                ret += b.Length;
            }
            return ret - offset;
        }
    }

    /// <summary>
    /// Authentication reply body, with a fixed 24-byte layout. Write parses it from the wire and
    /// Read serializes it in the same order.
    /// </summary>
    public class LITE_AUTH_ACK : HDR {
        /// <summary>
        /// 4 single bytes (accept plus three bytes of res1) + 5 uints of 4 bytes each = 24.
        /// </summary>
        public const int SIZE = sizeof(byte) * 4 + 5 * sizeof(uint);

        public byte accept;
        /// <summary>
        /// Three bytes, filling out the four-byte block that begins with accept.
        /// </summary>
        public byte[] res1;
        public uint signature;
        public uint serv_feat;
        public uint serv_ver_ms;
        public uint serv_ver_ls;
        public uint serv_res;

        public LITE_AUTH_ACK() {
            res1 = new byte[3];
        }

        public override long Length {
            get { return base.Length + SIZE; }
        }

        /// <summary>
        /// Serializes accept, res1 and five big-endian uints after the header. It stops at the
        /// first field past ret + count.
        /// </summary>
        public override int Read(byte[] buffer, int offset, int count) {
            int ret = offset;
            ret = ret + base.Read(buffer, offset, count);
            int max = ret + count;
            byte[] b = null;
            for (int i = 0; i < 7; i++) {
                switch (i) {
                    case 0: {
                            b = new byte[1];
                            b[0] = accept;
                            break;
                        }
                    case 1: {
                            b = res1;
                            break;
                        }
                    case 2: {
                            b = BitConverter.GetBytes(signature);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 3: {
                            b = BitConverter.GetBytes(serv_feat);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 4: {
                            b = BitConverter.GetBytes(serv_ver_ms);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 5: {
                            b = BitConverter.GetBytes(serv_ver_ls);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 6: {
                            b = BitConverter.GetBytes(serv_res);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                }
                if (ret + b.Length > max) { break; }
                Array.Copy(b, 0, buffer, ret, b.Length);
                ret += b.Length;
            }
            return ret - offset;
        }

        /// <summary>
        /// Parses accept, the three res1 bytes and five uints from just after the header. Any field
        /// beyond start + count keeps its prior value.
        /// </summary>
        public override void Write(byte[] buffer, int offset, int count) {
            base.Write(buffer, offset, count);
            // Body parsing starts right after HDR's own header size.
            int ret = offset + (int)base.Length;
            int max = ret + count;
            int len = 0;
            byte[] b = null;
            for (int i = 0; i < 7; i++) {
                switch (i) {
                    case 0: {
                            len = sizeof(byte);
                            break;
                        }
                    case 1: {
                            len = (int)res1.Length;
                            break;
                        }
                    // All five remaining fields are 32-bit, so one width covers cases 2 to 6.
                    case 2:
                    case 3:
                    case 4:
                    case 5:
                    case 6: {
                            len = sizeof(uint);
                            break;
                        }
                }
                // No bytes are taken for a field that would pass the bound, and the loop ends
                // there.
                if (ret + len > max) { break; }
                b = new byte[len];
                Array.Copy(buffer, ret, b, 0, len);
                ret += len;
                switch (i) {
                    case 0: {
                            accept = b[0];
                            break;
                        }
                    case 1: {
                            // res1 is filled in place, so its three-byte array instance is kept.
                            Array.Copy(b, 0, res1, 0, len);
                            break;
                        }
                    case 2: {
                            // The wire is big-endian, so the bytes are reversed to host order on
                            // little-endian machines before ToUInt32.
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            signature = BitConverter.ToUInt32(b, 0);
                            break;
                        }
                    case 3: {
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            serv_feat = BitConverter.ToUInt32(b, 0);
                            break;
                        }
                    case 4: {
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            serv_ver_ms = BitConverter.ToUInt32(b, 0);
                            break;
                        }
                    case 5: {
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            serv_ver_ls = BitConverter.ToUInt32(b, 0);
                            break;
                        }
                    case 6: {
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            serv_res = BitConverter.ToUInt32(b, 0);
                            break;
                        }
                }
            }
        }
    }

    /// <summary>
    /// Request body that extends the LITE_AUTH field list with a passcode and four fixed-width byte
    /// buffers. The v2 flag switches Length between the full body and the LITE_AUTH-sized body.
    /// </summary>
    public class LITE_OSC_AUTH : HDR {

        const int SIZE = 679; // LITE_AUTH(76) + passcode(4) + osDomain(257) + osAcct(257) + osPwd(65) + personalCode(20)
        /// <summary>
        /// The same 76-byte body size that LITE_AUTH reports.
        /// </summary>
        const int SIZE_v2 = 76;
        /// <summary>
        /// Only Length reads this flag. Read always walks all seventeen fields, so with v2 set only
        /// the caller's count keeps the extra fields from being written.
        /// </summary>
        public bool v2;

        public byte[] sha1_auth;
        public REQ_VIDEO_RES req_video_res;
        public REQ_VIDEO_RES small_screen_res;
        public uint signature;

        public uint cli_feat_opt;
        public uint cli_feat_must;
        public UInt16 dev_id;

        public byte using_srv_res;
        public byte option;
        public byte[] name;


        /// <summary>
        /// Written big-endian directly after name.
        /// </summary>
        public uint passcode;
        /// <summary>
        /// The four buffers go out at their full allocated widths of 257, 257, 65 and 20 bytes.
        /// Shorter contents are therefore zero-padded, and replacing an array with one of another
        /// length moves everything after it.
        /// </summary>
        public byte[] osDomain;
        public byte[] osAcct;
        public byte[] osPwd;
        public byte[] personalCode;

        /// <summary>
        /// The Array.Clear calls zero buffers that are freshly allocated, so all four text fields
        /// start as zero bytes.
        /// </summary>
        public LITE_OSC_AUTH() {
            v2 = false;
            sha1_auth = new byte[20];
            req_video_res = new REQ_VIDEO_RES();
            small_screen_res = new REQ_VIDEO_RES();
            name = new byte[32];

            osDomain = new byte[257]; Array.Clear(osDomain, 0, 257);
            osAcct = new byte[257]; Array.Clear(osAcct, 0, 257);
            osPwd = new byte[65]; Array.Clear(osPwd, 0, 65);
            personalCode = new byte[20]; Array.Clear(personalCode, 0, 20);
        }

        /// <summary>
        /// With v2 the reported body is the 76-byte LITE_AUTH part; otherwise it is the full 679
        /// bytes.
        /// </summary>
        public override long Length {
            get {
                if (v2) return base.Length + SIZE_v2;
                else return base.Length + SIZE;
            }
        }


        /// <summary>
        /// Writes the header, then the seventeen fields in order, and stops at the first that would
        /// pass ret + count. It returns the bytes written from offset.
        /// </summary>
        public override int Read(byte[] buffer, int offset, int count) {
            int ret = offset;
            ret += base.Read(buffer, offset, count);
            int max = ret + count;
            byte[] b = null;
            for (int i = 0; i < 17; i++) {
                switch (i) {
                    case 0: {
                            b = sha1_auth;
                            break;
                        }
                    case 1: {
                            b = BitConverter.GetBytes(req_video_res.w);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 2: {
                            b = BitConverter.GetBytes(req_video_res.h);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 3: {
                            b = BitConverter.GetBytes(small_screen_res.w);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 4: {
                            b = BitConverter.GetBytes(small_screen_res.h);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 5: {
                            b = BitConverter.GetBytes(signature);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 6: {
                            b = BitConverter.GetBytes(cli_feat_opt);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 7: {
                            b = BitConverter.GetBytes(cli_feat_must);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 8: {
                            b = BitConverter.GetBytes(dev_id);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 9: {
                            b = new byte[1];
                            b[0] = using_srv_res;
                            break;
                        }
                    case 10: {
                            b = new byte[1];
                            b[0] = option;
                            break;
                        }
                    case 11: {
                            b = name;
                            break;
                        }
                    // The passcode is the first field beyond the LITE_AUTH layout, so it starts
                    // exactly where a LITE_AUTH body ends.
                    case 12: {
                            b = BitConverter.GetBytes(passcode);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 13: {
                            b = osDomain;
                            break;
                        }
                    case 14: {
                            b = osAcct;
                            break;
                        }
                    case 15: {
                            b = osPwd;
                            break;
                        }
                    case 16: {
                            b = personalCode;
                            break;
                        }
                }
                // A large buffer such as osDomain is skipped entirely when fewer than 257 bytes
                // remain, and everything after it is skipped as well.
                if (ret + b.Length > max) { break; }
                Array.Copy(b, 0, buffer, ret, b.Length);
                ret += b.Length;
            }
            return ret - offset;
        }
    }

    /// <summary>
    /// Request body made of the LITE_AUTH fields, then a passcode, then a fixed 1536-byte JSON
    /// buffer. name and json are private and can only be filled through the Name and JSON setters.
    /// </summary>
    public class LITE_AUTH_JSON : HDR {

        /// <summary>
        /// 76 + 4 + 1536 = 1616 bytes. Unlike the JSON replies, the body size here is fixed
        /// whatever text is stored.
        /// </summary>
        public const int SIZE = 76 // LITE_AUTH fields
                            + sizeof(uint) // passcode
                            + 1536; // JSON

        public byte[] sha1_auth;
        public REQ_VIDEO_RES req_video_res;
        public REQ_VIDEO_RES small_screen_res;
        public uint signature;

        public uint cli_feat_opt;
        public uint cli_feat_must;
        public UInt16 dev_id;

        public byte using_srv_res;
        public byte option;

        /// <summary>
        /// A 32-byte buffer, written only by the Name setter and emitted whole by Read.
        /// </summary>
        private byte[] name;
        public uint passcode;
        private byte[] json = null;
        /// <summary>
        /// There is only a setter. The text is converted to ASCII, so characters ASCII cannot hold
        /// are replaced by the encoder's fallback. At most 31 bytes are copied and a zero is placed
        /// after them. For example, "Alice" fills bytes 0 to 4 and sets name[5] to 0.
        /// </summary>
        public string Name {
            set {
                byte[] tb = Encoding.Convert(Encoding.Unicode, Encoding.ASCII, Encoding.Unicode.GetBytes(value));
                // The cap of 31 keeps index len inside the 32-byte buffer for the terminator, and
                // the ASCII text has one byte per character.
                int len = Math.Min(name.Length - 1, value.Length);

                Array.Copy(tb, name, len);

                // Bytes after the terminator are left as they were, so a shorter name leaves
                // earlier contents behind the zero.
                name[len] = 0; // Terminate by Null
            }
        }
        public string JSON {
            // This decodes the whole 1536-byte buffer. Unlike the reply classes it does not stop
            // at the first zero, so the padding comes back as zero characters.
            get { return Encoding.UTF8.GetString(json); }
            set {
                // The UTF-8 bytes are capped at 1535 so the terminator fits. A 10-byte JSON text
                // fills bytes 0 to 9 and sets json[10] to 0, and anything beyond 1535 bytes is cut
                // off.
                byte[] tb = Encoding.UTF8.GetBytes(value);
                int len = Math.Min(json.Length - 1, tb.Length);
                Array.Copy(tb, json, len);
                json[len] = 0;
            }
        }

        /// <summary>
        /// Every scalar is set to zero and every buffer is sized to its fixed wire width, so Read
        /// can emit a valid body before any field is set.
        /// </summary>
        public LITE_AUTH_JSON() {
            sha1_auth = new byte[20]; Array.Clear(sha1_auth, 0, 20);
            req_video_res = new REQ_VIDEO_RES();
            small_screen_res = new REQ_VIDEO_RES();

            signature = 0;
            cli_feat_opt = 0;
            cli_feat_must = 0;
            dev_id = 0;

            using_srv_res = 0;
            option = 0;
            name = new byte[32]; Array.Clear(name, 0, 32);
            passcode = 0;
            json = new byte[1536]; Array.Clear(json, 0, 1536);
        }

        public override long Length {
            get { return base.Length + SIZE; }
        }

        /// <summary>
        /// Writes the header, then fourteen fields. The 1536-byte json buffer goes last, so the
        /// body keeps its fixed length whatever the text length.
        /// </summary>
        public override int Read(byte[] buffer, int offset, int count) {
            int ret = offset;
            ret += base.Read(buffer, offset, count);
            int max = ret + count;
            byte[] b = null;
            for (int i = 0; i < 14; i++) {
                switch (i) {
                    case 0: {
                            b = sha1_auth;
                            break;
                        }
                    case 1: {
                            b = BitConverter.GetBytes(req_video_res.w);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 2: {
                            b = BitConverter.GetBytes(req_video_res.h);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 3: {
                            b = BitConverter.GetBytes(small_screen_res.w);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 4: {
                            b = BitConverter.GetBytes(small_screen_res.h);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 5: {
                            b = BitConverter.GetBytes(signature);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 6: {
                            b = BitConverter.GetBytes(cli_feat_opt);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 7: {
                            b = BitConverter.GetBytes(cli_feat_must);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 8: {
                            b = BitConverter.GetBytes(dev_id);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 9: {
                            b = new byte[1];
                            b[0] = using_srv_res;
                            break;
                        }
                    case 10: {
                            b = new byte[1];
                            b[0] = option;
                            break;
                        }
                    case 11: {
                            b = name;
                            break;
                        }
                    case 12: {
                            b = BitConverter.GetBytes(passcode);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    // json is emitted at its full 1536 bytes, so with less room than that after
                    // passcode the JSON is omitted entirely.
                    case 13: {
                            b = json;
                            break;
                        }

                }
                if (ret + b.Length > max) { break; }
                Array.Copy(b, 0, buffer, ret, b.Length);
                ret += b.Length;
            }
            return ret - offset;
        }

    }

    /// <summary>
    /// Authentication reply with a 24-byte fixed part followed by a variable-length JSON byte run.
    /// Length, Read and Write all depend on the current json array rather than on a fixed size.
    /// </summary>
    public class LITE_AUTH_JSON_ACK : HDR {

        /// <summary>
        /// The 24-byte fixed part: accept, option, two bytes of res1 and five uints. Length does
        /// not use this constant.
        /// </summary>
        public const int SIZE = sizeof(byte) * 4 + 5 * sizeof(uint);
        public byte accept;
        public byte option;
        /// <summary>
        /// Two bytes here, since accept and option take the other two one-byte slots.
        /// </summary>
        public byte[] res1;
        public uint signature;
        public uint serv_feat;
        public uint serv_ver_ms;
        public uint serv_ver_ls;
        public uint serv_res;
        /*HTTP[2] or JSON[1] char*/
        public byte[] json;
        /// <summary>
        /// The getter decodes up to the first zero byte, so a terminator received from the wire
        /// ends the text. TakeWhile throws on a null json. The setter replaces json with exactly
        /// the UTF-8 bytes, capped at 1535, and adds no terminator. For example, "{}" gives a
        /// 2-byte array.
        /// </summary>
        public string JSON {
            get {
                return Encoding.UTF8.GetString(json.TakeWhile(b => { return !b.Equals(0); }).ToArray());
            }
            set {
                byte[] tb = Encoding.UTF8.GetBytes(value);
                int len = Math.Min(1535, tb.Length);
                json = new byte[len];
                Array.Copy(tb, 0, json, 0, len);
            }
        }

        /// <summary>
        /// json starts null, so Length counts no JSON bytes until JSON is set or Write parses a
        /// reply.
        /// </summary>
        public LITE_AUTH_JSON_ACK() {
            accept = 0;
            option = 0;
            res1 = new byte[2]; Array.Clear(res1, 0, 2);
            signature = 0;
            serv_feat = 0;
            serv_ver_ms = 0;
            serv_ver_ls = 0;
            serv_res = 0;
            json = null;
        }
        /// <summary>
        /// Header + 24 fixed bytes + the current json length, with 0 when null. For example, after
        /// JSON = "{}", this is the header + 26.
        /// </summary>
        public override long Length {
            get {
                return base.Length + sizeof(byte) + sizeof(byte) + 2 * sizeof(byte) + 5 * sizeof(uint)
                    + ((json == null) ? 0 : json.Length); // JSON character array
            }
        }

        /// <summary>
        /// Writes the header, the fixed part, and then json as it stands, returning the bytes
        /// written from offset. json must be non-null by the time the last case runs, because its
        /// Length is read there.
        /// </summary>
        public override int Read(byte[] buffer, int offset, int count) {
            int ret = offset;
            ret = ret + base.Read(buffer, offset, count);
            int max = ret + count;
            byte[] b = null;
            for (int i = 0; i < 9; i++) {
                switch (i) {
                    case 0: {
                            b = new byte[1];
                            b[0] = accept;
                            break;
                        }
                    case 1: {
                            b = new byte[1];
                            b[0] = option;
                            break;
                        }
                    case 2: {
                            b = res1;
                            break;
                        }
                    case 3: {
                            b = BitConverter.GetBytes(signature);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 4: {
                            b = BitConverter.GetBytes(serv_feat);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 5: {
                            b = BitConverter.GetBytes(serv_ver_ms);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 6: {
                            b = BitConverter.GetBytes(serv_ver_ls);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 7: {
                            b = BitConverter.GetBytes(serv_res);
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            break;
                        }
                    case 8: {
                            b = json;
                            break;
                        }
                }
                if (ret + b.Length > max) { break; }
                Array.Copy(b, 0, buffer, ret, b.Length);
                ret += b.Length;
            }
            return ret - offset;
        }

        /// <summary>
        /// Parses the reply. Here max is offset + count, so count covers the header as well as the
        /// body. After the fixed fields, json receives whatever bytes remain, up to 1535.
        /// </summary>
        public override void Write(byte[] buffer, int offset, int count) {
            base.Write(buffer, offset, count);
            int ret = offset + (int)base.Length;
            // Unlike the fixed-layout Write methods, this bound counts from offset rather than
            // from the end of the header.
            int max = offset + count;
            int len = 0;
            byte[] b = null;
            for (int i = 0; i < 9; i++) {
                switch (i) {
                    case 0:
                    case 1: {
                            len = sizeof(byte);
                            break;
                        }
                    case 2: {
                            len = (int)res1.Length;
                            break;
                        }
                    case 3:
                    case 4:
                    case 5:
                    case 6:
                    case 7: {
                            len = sizeof(uint);
                            break;
                        }
                    case 8: {
                            // The JSON width is the remaining room, capped at 1535. With count =
                            // header + 24 + 40, json gets 40 bytes. With exactly header + 24 it
                            // becomes an empty array, and with more than 1535 bytes left the
                            // excess is ignored.
                            len = Math.Min(1535, max - ret);
                            break;
                        }
                }
                // This can only stop the fixed fields. For the JSON case len never exceeds max -
                // ret, so it always passes once reached.
                if (ret + len > max) { break; }

                b = new byte[len];
                Array.Copy(buffer, ret, b, 0, len);
                ret += len;

                switch (i) {
                    case 0: {
                            accept = b[0];
                            break;
                        }
                    case 1: {
                            option = b[0];
                            break;
                        }
                    case 2: {
                            Array.Copy(b, 0, res1, 0, len);
                            break;
                        }
                    case 3: {
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            signature = BitConverter.ToUInt32(b, 0);
                            break;
                        }
                    case 4: {
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            serv_feat = BitConverter.ToUInt32(b, 0);
                            break;
                        }
                    case 5: {
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            serv_ver_ms = BitConverter.ToUInt32(b, 0);
                            break;
                        }
                    case 6: {
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            serv_ver_ls = BitConverter.ToUInt32(b, 0);
                            break;
                        }
                    case 7: {
                            if (BitConverter.IsLittleEndian) { Array.Reverse(b); }
                            serv_res = BitConverter.ToUInt32(b, 0);
                            break;
                        }
                    case 8: {
                            // A fresh array sized to the received bytes, so Length afterwards
                            // reflects them, including any zero terminator that arrived with them.
                            json = new byte[len];
                            Array.Copy(b, 0, json, 0, len);
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Returns true only when every bit of flag is set in serv_feat. With serv_feat 0b0110,
        /// flag 0b0100 gives true and 0b0101 gives false. A flag of 0 always gives true.
        /// </summary>
        public bool IsFeatureOptionOn(uint flag) {
            return (((serv_feat) & flag) == flag);
        }

    }

    /// <summary>
    /// Command-channel login request: a 20-byte digest followed by a fixed 1536-byte JSON buffer.
    /// It is only serialized.
    /// </summary>
    public class COMMAND_AUTH : HDR {

        /// <summary>
        /// 20 + 1536 = 1556 bytes, fixed whatever JSON text is stored.
        /// </summary>
        public const int SIZE = /*PASSWORD_FIXED_SIZE*/ 20 + 1536 /*JSON Length*/ ;

        public byte[] sha1_auth;
        private byte[] json;
        /// <summary>
        /// Behaves as in LITE_AUTH_JSON: the getter decodes the whole buffer including padding
        /// zeros. The setter caps the text at 1535 UTF-8 bytes and writes a zero after it.
        /// </summary>
        public string JSON {
            get { return Encoding.UTF8.GetString(json); }
            set {
                byte[] tb = Encoding.UTF8.GetBytes(value);
                int len = Math.Min(1535, tb.Length);
                Array.Copy(tb, json, len);
                json[len] = 0;
            }
        }

        public COMMAND_AUTH() {
            sha1_auth = new byte[20]; Array.Clear(sha1_auth, 0, 20);
            json = new byte[1536]; Array.Clear(json, 0, 1536);
        }


        public override long Length {
            get { return base.Length + SIZE; }
        }

        /// <summary>
        /// Writes the header, the digest and the full JSON buffer. count bounds the body bytes
        /// after the header, so the JSON is written only when count is at least 1556.
        /// </summary>
        public override int Read(byte[] buffer, int nOffset, int nCount) {
            // Login Through COMMAND
            int ret = nOffset;
            ret = ret + base.Read(buffer, nOffset, nCount);
            int max = ret + nCount;
            byte[] b = null;
            for (int i = 0; i < 2; i++) {
                switch (i) {
                    case 0: {
                            b = sha1_auth;
                            break;
                        }
                    case 1: {
                            b = json;
                            break;
                        }
                }
                // If the 1536-byte buffer does not fit it is skipped whole, and the body ends
                // after the digest.
                if (ret + b.Length > max) { break; }
                Array.Copy(b, 0, buffer, ret, b.Length);
                ret += b.Length;
            }
            return ret - nOffset;
        }

    }

    /// <summary>
    /// Command-channel login reply: one accept byte followed by a variable-length JSON byte run,
    /// decoded by Write and emitted by Read.
    /// </summary>
    public class COMMAND_AUTH_ACK : HDR {

        /// <summary>
        /// 1 + 1536 = 1537. Length ignores this constant and uses the actual json length.
        /// </summary>
        public const int SIZE = sizeof(byte) + 1536;
        /// Accept HTTP(2)/JSON(1)/None(0) Character 
        public byte accept;
        private byte[] json;
        /// <summary>
        /// As in LITE_AUTH_JSON_ACK, the getter stops at the first zero and throws on a null json.
        /// The setter stores exactly the UTF-8 bytes, capped at 1535, with no terminator.
        /// </summary>
        public string JSON {
            get {
                return Encoding.UTF8.GetString(json.TakeWhile(b => { return !b.Equals(0); }).ToArray());
            }
            set {
                byte[] tb = Encoding.UTF8.GetBytes(value);
                int len = Math.Min(1535, tb.Length);
                json = new byte[len];
                Array.Copy(tb, 0, json, 0, len);
            }
        }

        /// <summary>
        /// With json null, Length is the header plus 1. Read needs json to be set first, because it
        /// reads json.Length.
        /// </summary>
        public COMMAND_AUTH_ACK() {
            accept = 0;
            json = null;
        }

        /// <summary>
        /// The header + 1 accept byte + the current json length, with 0 when null.
        /// </summary>
        public override long Length {
            get {
                return base.Length + sizeof(byte) // accept
                + ((json == null) ? 0 : json.Length)
                ; // JSON character array
            }
        }

        /// <summary>
        /// Writes the header, accept and json, returning the bytes written from offset.
        /// </summary>
        public override int Read(byte[] buffer, int nOffset, int nCount) {
            int ret = nOffset;
            ret = ret + base.Read(buffer, nOffset, nCount);
            // Here the bound counts from nOffset, so nCount must cover the header too. With a
            // header of h bytes and 10 JSON bytes, nCount must be at least h + 11 for the JSON to
            // be written.
            int max = nOffset + nCount;
            byte[] b = null;
            for (int i = 0; i < 2; i++) {
                switch (i) {
                    case 0: {
                            b = new byte[1];
                            b[0] = accept;
                            break;
                        }
                    case 1: {
                            b = json;
                            break;
                        }
                }
                if (ret + b.Length > max) { break; }
                Array.Copy(b, 0, buffer, ret, b.Length);
                ret += b.Length;
            }
            return ret - nOffset;
        }

        /// <summary>
        /// Parses the accept byte right after the header, then takes all remaining bytes up to 1535
        /// as json. nCount covers the header as well.
        /// </summary>
        public override void Write(byte[] buffer, int nOffset, int nCount) {
            base.Write(buffer, nOffset, nCount);
            int ret = nOffset + (int)base.Length;
            int max = nOffset + nCount;
            int len = 0;
            byte[] b = null;
            for (int i = 0; i < 2; i++) {
                switch (i) {
                    case 0: {
                            len = sizeof(byte);
                            break;
                        }
                    case 1: {
                            // The JSON width is the room left before the bound, capped at 1535. A
                            // buffer ending right after accept yields an empty json array rather
                            // than null.
                            len = Math.Min(1535, max - ret);
                            break;
                        }
                }
                if (ret + len > max) { break; }

                b = new byte[len];
                Array.Copy(buffer, ret, b, 0, len);
                ret += len;

                switch (i) {
                    case 0: {
                            accept = b[0];
                            break;
                        }
                    case 1: {
                            // The fresh array matches the received byte count, so Length
                            // afterwards includes exactly those bytes.
                            json = new byte[len];
                            Array.Copy(b, 0, json, 0, len);
                            break;
                        }
                }
            }

        }

    }

    // a large packet frame might be splitted into separate frag. units, where each frag. unit is assigned a VideoPackage header.
    public class VideoPackage {
        /// <summary>
        /// A plain holder with no serialization of its own. Nothing here ties size to data's
        /// length.
        /// </summary>
        public uint size;
        public uint timestamp; // Relative timestamp to the previous video package in order to fulfill live streaming
        public byte[] data;

        /// <summary>
        /// data stays null until a caller assigns the fragment bytes.
        /// </summary>
        public VideoPackage() {
            size = 0;
            timestamp = 0;
            data = null;
        }

    }

}
