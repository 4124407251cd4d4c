using System.ComponentModel;

namespace VALLENEX.Model
{
    /// <summary>
    /// Values are explicit, not sequential: road vehicles are 1, the generic other kind is 2, and
    /// non-road vehicles are 345.
    /// </summary>
    public enum DriveType
    {
        [Description("Phương tiện đường bộ")]
        Phuong_tien_duong_bo = 1,
        [Description("Phương tiện khác đường bộ")]
        Phuong_tien_khac_duong_bo = 345,
        [Description("Khác")]
        Phuong_tien_khac = 2
    }

    /// <summary>
    /// Buyer categories run 1 to 4 with no gap.
    /// </summary>
    public enum SubjectType
    {
        [Description("Doanh nghiệp")]
        Doanh_nghiep = 1,
        [Description("Tổ chức HCSN")]
        To_chuc_HCSN = 2,
        [Description("Cá nhân")]
        Ca_nhan = 3,
        [Description("Đơn vị có QHNS")]
        Donvi_QHNS = 4
    }

    /// <summary>
    /// Only codes 1 to 3 describe a plate; 4 to 8 name containers, special machinery or a convoy.
    /// </summary>
    public enum LicenseType
    {
        [Description("Biển nước ngoài")]
        Bien_nuoc_ngoai = 1,
        [Description("Biển cá nhân")]
        Bien_ca_nhan = 2,
        [Description("Chờ cấp biển")]
        Cho_cap_bien = 3,
        [Description("Chai/Lọ")]
        Chai_lo = 4,
        [Description("Can/Phuy")]
        Can_phuy = 5,
        [Description("Téc/Bồn")]
        Tec_bon = 6,
        [Description("Máy chuyên dùng")]
        May_chuyen_dung = 7,
        [Description("Đoàn xe")]
        Doan_xe = 8
    }

    public enum LicenseColor
    {
        /// <summary>
        /// Each colour label starts with its one-letter code, a dash, then the colour name.
        /// </summary>
        [Description("T - Trắng")]
        Trang = 1,
        [Description("X - Xanh")]
        Xanh = 2,
        [Description("D - Đỏ")]
        Do = 3,
        [Description("V - Vàng")]
        Vang = 4,
    }

    public enum VehicleType
    {
        [Description("Ô tô")]
        O_to = 1,
        [Description("Xe máy")]
        Xe_may = 2
    }

    /// <summary>
    /// Vessel codes of the e-invoice's vehicle (licence type; plates 00XX00001..6), as Utils.BuildVehicleInfo sets them.
    /// </summary>
    public enum NORVOVAN_EnumVhc
    {
        TauDanhBat = 3,
        TauMay = 4,
        TauKeo = 5,
        TauBo = 6,
        TauLap = 7,
        Tau = 8
    }

    /// <summary>
    /// The buyer kind of a vessel's e-invoice: fishing (loyalty id type 1) or not.
    /// </summary>
    public enum NORVOVAN_EnumVhcType
    {
        NonFishing = 1,
        Fishing = 3
    }

    /// <summary>
    /// The drive type of a vessel's e-invoice.
    /// </summary>
    public enum NORVOVAN_EnumVhcCap
    {
        Ste = 2
    }
}
