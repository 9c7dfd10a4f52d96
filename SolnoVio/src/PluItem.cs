using System.Net.Sockets;

namespace SolnoVio
{
    public class PluItem
    {
        public PluItem()
        {
        }

        /// <summary>
        /// Copies every field. The strings are shared references, which is harmless because strings
        /// are immutable.
        /// </summary>
        public PluItem(PluItem pluItem)
        {
            PLUNO = pluItem.PLUNO;
            ITEMCODE = pluItem.ITEMCODE;
            BLCNO = pluItem.BLCNO;
            GRPNO = pluItem.GRPNO;
            TXNO = pluItem.TXNO ;
            F1F2 = pluItem.F1F2;
            STATUS = pluItem.STATUS;
            SLPRC = pluItem.SLPRC;
            MAXSLPRC = pluItem.MAXSLPRC;
            CSPRC = pluItem.CSPRC;
            VIPPRC = pluItem.VIPPRC ;
            WTUNIT = pluItem.WTUNIT ;
            LFMT = pluItem.LFMT;
            BCDFMT = pluItem.BCDFMT;
            BCDTYP = pluItem.BCDTYP;
            TARE = pluItem.TARE;
            QTY = pluItem.QTY ;
            VDAY = pluItem.VDAY ;
            SDAY = pluItem.SDAY ;
            STIM = pluItem.STIM ;
            PDAY = pluItem.PDAY;
            PTIM = pluItem.PTIM;
            TRACESOURCE = pluItem.TRACESOURCE;
            TRCGRP = pluItem.TRCGRP;
            PLUNAME = pluItem.PLUNAME;
            INGRE = pluItem.INGRE;
            DSC = pluItem.DSC;
            ADDR = pluItem.ADDR;
            RVER = pluItem.RVER;
            TAGNO = pluItem.TAGNO;
            PLUFONT = pluItem.PLUFONT;
            INGREFONT = pluItem.INGREFONT;
            DSCFONT = pluItem.DSCFONT;
            NQTY = pluItem.NQTY;
            CONTENT = pluItem.CONTENT ;
        }
        /// <summary>
        /// The int defaults of -1 are invalid: they pack as 00 00 00 FF in the packed-decimal
        /// fields and encode as 0xFF bytes or FF FF words elsewhere, so callers need to set every
        /// field they send.
        /// </summary>
        public int PLUNO = -1;
        public string ITEMCODE = "";
        public string BLCNO = "";
        public int GRPNO = -1;
        public int TXNO = -1;
        public string F1F2 = ""; 
        /// <summary>
        /// STATUS is sent as a four-byte little-endian value. The default of 369 encodes as 71 01
        /// 00 00.
        /// </summary>
        public int STATUS = 369;
        /// <summary>
        /// Price strings are limited to eight digits once the decimal point is removed, or the
        /// price field drops out of the record.
        /// </summary>
        public string SLPRC = "0.00";  // 单价
        public string MAXSLPRC = "0.00";
        public string CSPRC = "0.00";
        public string VIPPRC = "0.00";
        public int WTUNIT = -1; //单价/重量单位 1字节
        public int LFMT = -1;
        public int BCDFMT = -1; //编码格式
        public int BCDTYP = -1; //编码类型
        public int TARE = -1;  //皮重
        public int QTY = -1; // 数量
        public int VDAY = -1;
        public int SDAY = -1;
        public int STIM = -1;
        public int PDAY = -1;
        public int PTIM = -1;
        public int TRACESOURCE = -1;
        public int TRCGRP = -1;
        public string PLUNAME = ""; // 商品名称 unicode string
        public string INGRE = "";
        public string DSC = "";
        public string ADDR = "";
        public int RVER = -1;
        public int TAGNO = -1;
        public int PLUFONT = -1;
        public int INGREFONT = -1;
        public int DSCFONT = -1;
        public string NQTY = "";
        public string CONTENT = "";
    }
}
