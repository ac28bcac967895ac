/*
 * Lays out a pen input message as a plain struct: a size field, position, pen id and a payload
 * whose two views, generic pen data and Apple Pencil data, share the same bytes.
 */
using System;
using System.Runtime.InteropServices;

namespace solmetix.Iris
{
    public struct ControlPenMsg
    {
        /// <summary>
        /// 64 matches PenInfo's sequential size. Its seven 4-byte fields give 28 and the UInt16
        /// makes 30. Two padding bytes then align Reserved, and Reserved's eight UInt32 add 32.
        /// </summary>
        public const UInt16 PENSIZE = 64;
        /// <summary>
        /// 24 matches ApplePencilInfo: five 4-byte floats plus one UInt32.
        /// </summary>
        public const UInt16 APPLESIZE = 24;
        public UInt16 DataSize;
        public UInt32 XPos;
        public UInt32 YPos;
        public UInt32 PenId;
        public PayloadUnion payload;

        public struct ApplePencilInfo
        {
            public float Force;
            public float AltitudeAngle;
            public float AzimuthAngle;
            public float TiltX;
            public float TiltY;
            public UInt32 PointerFlag;
        }

        public unsafe struct PenInfo
        {
            public UInt32 PenFlag;
            public UInt32 Pressure;
            public UInt32 Rotation;
            public Int32 TiltX;
            public Int32 TiltY;
            public UInt32 PointerFlag;
            public UInt32 KeyStates;
            public UInt16 ButtonChangeType;
            public fixed UInt32 Reserved[8];
        }

        public ControlPenMsg(UInt16 dataSize)
        {
            XPos = 0;
            YPos = 0;
            PenId = 0;
            // The caller picks DataSize; nothing here ties it to the payload view that gets
            // filled.
            DataSize = dataSize;
            payload = new PayloadUnion();
        }
    
        /// <summary>
        /// Both views start at offset 0, so writing one overwrites the other's leading bytes, and
        /// the union takes PenInfo's 64 bytes.
        /// </summary>
        [StructLayout(LayoutKind.Explicit)]
        public struct PayloadUnion
        {
            [FieldOffset(0)]
            public PenInfo pen;
            [FieldOffset(0)]
            public ApplePencilInfo apple_pencil;

            public PayloadUnion()
            {
                pen = default(PenInfo);
                apple_pencil = default(ApplePencilInfo);
            }
        };
    };
}
