/*
 * Holds a fixed catalog of response codes and messages and resolves codes back to them at run
 * time. Each instance adds itself to one static dictionary when it is built, keyed by its
 * four-segment code. The static fields below therefore fill that registry in declaration order,
 * and FromCode, GetMessage and All read from it. The static constructor then adds one entry per
 * bank error code under two bank API prefixes. GetBankResponse maps a bank name plus an error code
 * to those entries, and creates and registers a new entry for a code it has not seen. The last
 * segment of a code decides whether it counts as success, error or warning.
 */
using System;
using System.Collections.Generic;

namespace EvvaVio.Utils
{
    /// <summary>
    /// Catalog cac response chuan cua Zaltalio.
    /// So sanh ket qua khong phu thuoc vao text: xet Code.
    /// Moi thong diep phan hoi tu web/desktop deu mang Code dang  TT API - XXX - XXX - TT MessageWeb - MessageDesktop.
    /// </summary>
    public sealed class Response
    {
        //Dang ky catalog
        private static readonly Dictionary<string, Response> Registry = new Dictionary<string, Response>();

        //Các Response thành công
        public static readonly Response Success = new Response("00-000-001-00", "Thành công");
        /// <summary>
        /// Registry keys are whole codes, so Success and SystemError share their first three
        /// segments and still register as two entries, told apart only by the final 00 or 01.
        /// </summary>
        public static readonly Response SystemError = new Response("00-000-001-01", "Lỗi hệ thống");

        /// <summary>
        /// The Msg texts used here are const fields declared further down. Consts are compile-time
        /// values, so their later position is harmless; only non-const static fields depend on
        /// declaration order.
        /// </summary>
        public static readonly Response CommandInvalid = new Response("00-001-001-01", MsgCommandInvalid);
        public static readonly Response InvalidLogCode = new Response("00-001-002-01", MsgInvalidLogCode);
        public static readonly Response NoMatchingLog = new Response("00-001-003-01", MsgNoMatchingLog);

        /// <summary>
        /// This group follows a layout that many groups below repeat: item 001 ending -00 is the
        /// success entry, item 002 ending -01 is the general failure, and more specific causes
        /// follow.
        /// </summary>
        public static readonly Response ConnectionSuccess = new Response("00-002-001-00", MsgConnectionSuccess);
        public static readonly Response ConnectionFailed = new Response("00-002-002-01", "Kết nối thất bại");
        public static readonly Response ApiConnectionFailed = new Response("00-002-003-01", MsgApiConnectionFailed);
        public static readonly Response ProviderUnavailable = new Response("00-002-004-01", MsgProviderUnavailable);
        public static readonly Response ProviderSystemError = new Response("00-002-005-01", MsgProviderSystemError);
        public static readonly Response TcpConnectionLost = new Response("00-002-006-01", MsgTcpConnectionLost);

        public static readonly Response AuthSuccess = new Response("01-001-001-00", MsgAuthSuccess);
        public static readonly Response AuthFailed = new Response("01-001-002-01", "Xác thực thất bại");
        public static readonly Response TokenEmpty = new Response("01-001-003-01", MsgTokenEmpty);
        public static readonly Response TokenInvalid = new Response("01-001-004-01", MsgTokenInvalid);
        public static readonly Response AuthConfigMissing = new Response("01-001-005-01", MsgAuthConfigMissing);

        public static readonly Response IdentifySuccess = new Response("02-001-001-00", MsgIdentifySuccess);
        public static readonly Response IdentifyFailed = new Response("02-001-002-01", "Định danh thất bại");
        public static readonly Response TransactionInProgress = new Response("02-001-003-01", MsgTransactionInProgress);
        public static readonly Response LoyaltyAccountDisabled = new Response("02-001-004-01", MsgLoyaltyAccountDisabled);

        public static readonly Response LoyaltySuccess = new Response("02-002-001-00", MsgLoyaltySuccess);
        public static readonly Response LoyaltyFailed = new Response("02-002-002-01", "Gửi tích điểm thất bại");
        public static readonly Response TransactionNoPermission = new Response("02-002-003-01", MsgTransactionNoPermission);

        public static readonly Response PresetSuccess = new Response("02-003-001-00", MsgPresetSuccess);
        public static readonly Response PresetFailed = new Response("02-003-002-01", "Đặt lệnh thất bại");
        public static readonly Response PresetNoTransactionType = new Response("02-003-003-01", MsgPresetNoTransactionType);
        public static readonly Response PresetMissingIdentity = new Response("02-003-004-01", MsgPresetMissingIdentity);
        public static readonly Response PresetNotIdentified = new Response("02-003-005-01", MsgPresetNotIdentified);
        /// <summary>
        /// These two end in -02, so IsWarning is true and IsError is false for them, and
        /// GetTypeCode returns "02".
        /// </summary>
        public static readonly Response PresetExisted = new Response("02-003-006-02", MsgPresetExisted);
        public static readonly Response PresetAlreadySent = new Response("02-003-007-02", MsgPresetAlreadySent);

        public static readonly Response QuotaSuccess = new Response("02-004-001-00", MsgQuotaValid);
        public static readonly Response QuotaInvalid = new Response("02-004-002-01", "Kiểm tra hạn mức thất bại");
        /// <summary>
        /// The shift and quota-limit entries end -02 and count as warnings, while EscAccessFailed
        /// ends -01 and counts as an error, even though all of them share group 02-004.
        /// </summary>
        public static readonly Response NoWorkShiftOpen = new Response("02-004-003-02", MsgNoWorkShiftOpen);
        public static readonly Response QuotaExceededOrder = new Response("02-004-004-02", MsgQuotaExceededOrder);
        public static readonly Response QuotaExceededQuantity = new Response("02-004-005-02", MsgQuotaExceededQuantity);
        public static readonly Response QuotaExceededAmount = new Response("02-004-006-02", MsgQuotaExceededAmount);
        public static readonly Response QuotaExceededRefund = new Response("02-004-007-02", MsgQuotaExceededRefund);
        public static readonly Response EscAccessFailed = new Response("02-004-008-01", MsgEscAccessFailed);

        public static readonly Response InvoiceSuccess = new Response("02-005-001-00", MsgInvoiceSuccess);
        public static readonly Response InvoiceFailed = new Response("02-005-002-01", "Tạo hóa đơn thất bại");
        public static readonly Response InvoicePermissionDenied = new Response("02-005-003-01", MsgInvoicePermissionDenied);
        public static readonly Response InvoiceAlreadyExported = new Response("02-005-004-02", MsgInvoiceAlreadyExported);

        public static readonly Response PaymentSuccess = new Response("03-001-001-00", MsgPaymentSuccess);
        public static readonly Response PaymentFailed = new Response("03-001-002-01", "Thanh toán thất bại");
        /// <summary>
        /// Items 003 to 005 end -02, so an already paid log or one held by someone else reports
        /// IsWarning, whereas PaymentFailed reports IsError.
        /// </summary>
        public static readonly Response PaymentAlreadyCompleted = new Response("03-001-003-02", MsgPaymentAlreadyCompleted);
        public static readonly Response PumpLogProcessedByOther = new Response("03-001-004-02", MsgPumpLogProcessedByOther);
        public static readonly Response LogProcessedByOther = new Response("03-001-005-02", MsgLogProcessedByOther);

        public static readonly Response AssignSuccess = new Response("03-002-001-00", MsgAssignSuccess);
        public static readonly Response AssignFailed = new Response("03-002-002-01", "Gán log thất bại");
        public static readonly Response PumpNotSelected = new Response("03-002-003-01", MsgPumpNotSelected);
        public static readonly Response PaymentTypeUnknown = new Response("03-002-004-01", MsgPaymentTypeUnknown);

        public static readonly Response QrSuccess = new Response("03-003-001-00", MsgQrSuccess);
        public static readonly Response QrFailed = new Response("03-003-002-01", "Tạo QR thất bại");
        public static readonly Response PaymentHubUnavailable = new Response("03-003-003-01", MsgPaymentHubUnavailable);
        /// <summary>
        /// MinAmountNotMet ends -02, so the amount check is reported as a warning and not as an
        /// error like PaymentHubUnavailable.
        /// </summary>
        public static readonly Response MinAmountNotMet = new Response("03-003-004-02", MsgMinAmountNotMet);
       
        public static readonly Response OrderSuccess = new Response("03-004-001-00", MsgOrderSuccess);
        public static readonly Response OrderFailed = new Response("03-004-002-01", "Tạo đơn hàng thất bại");
        public static readonly Response NoProductSelected = new Response("03-004-003-01", MsgNoProductSelected);
        public static readonly Response NoAmountEntered = new Response("03-004-004-01", MsgNoAmountEntered);

        public static readonly Response InvoiceInfoSuccess = new Response("03-005-001-00", MsgInvoiceInfoSuccess);
        public static readonly Response InvoiceInfoFailed = new Response("03-005-002-01", "Thao tác thông tin hóa đơn thất bại");
        public static readonly Response InvoiceInfoNotFound = new Response("03-005-003-01", MsgInvoiceInfoNotFound);
        /// <summary>
        /// InvoiceInfoLoaded is a second success in group 03-005, numbered after the failures, so a
        /// success is recognised by its -00 suffix and not by item 001.
        /// </summary>
        public static readonly Response InvoiceInfoLoaded = new Response("03-005-004-00", MsgInvoiceInfoLoaded);

        // // Tham số mã API gọi
        public const string ApiBankBritetor = "03-006";
        /// <summary>
        /// These prefixes form the first two segments of every bank error code, for example
        /// 03-007-404-01 for MB error 404. No catalog entry above uses either prefix, so bank
        /// entries cannot collide with them.
        /// </summary>
        public const string ApiBankMb = "03-007";

        // // Tham số tên hình thức thanh toán
        public const string BankBritetor = "BRITETOR";
        /// <summary>
        /// Each bank name is paired with the prefix above it through a case in GetBankResponse, and
        /// each prefix is paired with its error table in the static constructor.
        /// </summary>
        public const string BankMb = "MB";

        /// <summary>
        /// Group 04-001 covers the Agas link; every entry after the success ends -01.
        /// </summary>
        public static readonly Response AgasSuccess = new Response("04-001-001-00", MsgAgasSuccess);
        public static readonly Response AgasFailed = new Response("04-001-002-01", "Kết nối Agas thất bại");
        public static readonly Response AgasDisconnected = new Response("04-001-003-01", MsgAgasDisconnected);
        public static readonly Response AgasSendCommandFailed = new Response("04-001-004-01", MsgAgasSendCommandFailed);
        public static readonly Response AgasLogonFailed = new Response("04-001-005-01", MsgAgasLogonFailed);
        public static readonly Response AgasConfigFailed = new Response("04-001-006-01", MsgAgasConfigFailed);

        public static readonly Response PumpSuccess = new Response("04-002-001-00", MsgPumpSuccess);
        public static readonly Response PumpFailed = new Response("04-002-002-01", "Thao tác vòi bơm thất bại");
        public static readonly Response PumpConfigNotLoaded = new Response("04-002-003-01", MsgPumpConfigNotLoaded);
        public static readonly Response StopRefundFailed = new Response("04-002-004-01", MsgStopRefundFailed);
        public static readonly Response RefundInProgress = new Response("04-002-005-02", MsgRefundInProgress);
        public static readonly Response PumpOutOfWorkShift = new Response("04-002-006-02", MsgPumpOutOfWorkShift);
        public static readonly Response PresetCancelledByPump = new Response("04-002-007-02", MsgPresetCancelledByPump);
        public static readonly Response RefundNotAvailable = new Response("04-002-008-01", MsgRefundNotAvailable);
        /// <summary>
        /// QuotaExpired ends -02, so an expired transaction counts as a warning even though it sits
        /// in the pump group.
        /// </summary>
        public static readonly Response QuotaExpired = new Response("04-002-009-02", MsgQuotaExpired);

        public static readonly Response ConfigSuccess = new Response("04-003-001-00", MsgConfigSuccess);
        public static readonly Response ConfigFailed = new Response("04-003-002-01", "Cập nhật cấu hình thất bại");
        public static readonly Response WorkShiftInfoMissing = new Response("04-003-003-01", MsgWorkShiftInfoMissing);
        /// <summary>
        /// ConfigUpdated ends -02 and is a warning, unlike the -01 WorkShiftInfoMissing above it.
        /// </summary>
        public static readonly Response ConfigUpdated = new Response("04-003-004-02", MsgConfigUpdated);

        public static readonly Response ZaltalioInvoiceSuccess = new Response("05-001-001-00", MsgZaltalioInvoiceSuccess);
        public static readonly Response ZaltalioInvoiceFailed = new Response("05-001-002-01", "Tạo chứng từ thất bại");
        /// <summary>
        /// TransactionAlreadyExists ends -02, so an already created document is a warning while the
        /// other failures in this group are errors.
        /// </summary>
        public static readonly Response TransactionAlreadyExists = new Response("05-001-003-02", MsgTransactionAlreadyExists);
        /// <summary>
        /// This entry uses its own literal text, not MsgInvoiceExportError, so its Message has no
        /// {0} slot.
        /// </summary>
        public static readonly Response InvoiceExportError = new Response("05-001-004-01", "Xuất hóa đơn trả hàng lỗi");
        public static readonly Response TaxNumberInvalid = new Response("05-001-005-01", MsgTaxNumberInvalid);
        public static readonly Response AddressEmpty = new Response("05-001-006-01", MsgAddressEmpty);
        public static readonly Response CustomerNameEmpty = new Response("05-001-007-01", MsgCustomerNameEmpty);
        public static readonly Response ProductPriceNotFound = new Response("05-001-008-01", MsgProductPriceNotFound);
        public static readonly Response QuantityTooSmall = new Response("05-001-009-01", MsgQuantityTooSmall);
        public static readonly Response WorkShiftNotFound = new Response("05-001-010-01", MsgWorkShiftNotFound);
        public static readonly Response WorkShiftClosed = new Response("05-001-011-01", MsgWorkShiftClosed);
        public static readonly Response StoreNotIdentified = new Response("05-001-012-01", MsgStoreNotIdentified);
        public static readonly Response CompanyNotIdentified = new Response("05-001-013-01", MsgCompanyNotIdentified);

        // nhóm 06 - Kiot ESC
        public static readonly Response PumpInfoSuccess = new Response("06-001-001-00", "Lấy thông tin vòi bơm thành công");
        public static readonly Response PumpInfoNotFound = new Response("06-001-002-01", "Không tìm thấy thông tin vòi bơm");
        public static readonly Response PumpBusy         = new Response("06-001-003-01", "Vòi bơm đang bận");
        public static readonly Response AgasStatusFailed = new Response("06-001-004-01", "Không thể lấy trạng thái vòi bơm từ AGAS");

        /// <summary>
        /// CreateOrderSuccess has the same message as OrderSuccess (03-004-001-00), and
        /// CreateOrderFailed has the same text as OrderFailed, so only Code tells these pairs
        /// apart.
        /// </summary>
        public static readonly Response CreateOrderSuccess  = new Response("06-002-001-00", MsgOrderSuccess);
        public static readonly Response CreateOrderFailed   = new Response("06-002-002-01", "Tạo đơn hàng thất bại");
        public static readonly Response PumpIdRequired      = new Response("06-002-003-01", "Chưa chọn vòi bơm");
        public static readonly Response AmountInvalid       = new Response("06-002-004-01", "Số tiền phải lớn hơn 0");
        public static readonly Response PriceInvalid        = new Response("06-002-005-01", "Đơn giá không hợp lệ");
        public static readonly Response BritetorInfoRequired     = new Response("06-002-006-01", "Thiếu thông tin khách hàng PLXID");
        public static readonly Response PointUsedInvalid    = new Response("06-002-007-01", "Số điểm sử dụng không hợp lệ");
        public static readonly Response HoldPaymentFailed   = new Response("06-002-008-01", "Hold tiền thất bại");

        public static readonly Response PumpCompleteSuccess   = new Response("06-003-001-00", "Hoàn tất bơm thành công");
        /// <summary>
        /// Group 06-003 has no fixed success item: the successes are items 001, 003, 006 and 008,
        /// each ending -00, with the -01 failures between them.
        /// </summary>
        public static readonly Response PresetCodeInvalid     = new Response("06-003-002-01", MsgPresetCodeInvalid);
        public static readonly Response CancelPresetSuccess   = new Response("06-003-003-00", "Hủy lệnh thành công");
        public static readonly Response OrderPresetDataNotFound = new Response("06-003-004-01", MsgOrderPresetDataNotFound);
        public static readonly Response PumpNotFound          = new Response("06-003-005-01", MsgPumpNotFound);
        public static readonly Response PaymentCompleteSuccess = new Response("06-003-006-00", "Thanh toán bơm thành công");
        public static readonly Response PaymentCompleteFailed  = new Response("06-003-007-01", "Thanh toán bơm thất bại");
        public static readonly Response RefundSuccess          = new Response("06-003-008-00", "Hoàn tiền thành công");
        public static readonly Response RefundFailed           = new Response("06-003-009-01", "Hoàn tiền thất bại");

        public static readonly Response UserInfoSuccess       = new Response("06-004-001-00", "Lấy thông tin người dùng thành công");
        public static readonly Response UserInfoFailed        = new Response("06-004-002-01", "Lấy thông tin người dùng thất bại");
        public static readonly Response PosOnlyAccess         = new Response("06-004-003-01", "Chỉ POS mới được phép gọi API này");
        public static readonly Response CustomerInfoNotFound  = new Response("06-004-004-01", "Không có thông tin khách hàng");

        // nhóm 06-005 - Nhận diện biển số (license plate)
        public static readonly Response LicensePlateSuccess              = new Response("06-005-001-00", "Nhận diện biển số thành công");
        /// <summary>
        /// Every failure in the license-plate group ends -01, so a timeout or an unavailable
        /// service reports IsError just as an invalid image does.
        /// </summary>
        public static readonly Response LicensePlateInvalidImage         = new Response("06-005-002-01", "Dữ liệu hình ảnh không hợp lệ");
        public static readonly Response LicensePlateImageTooLarge        = new Response("06-005-003-01", "Hình ảnh quá lớn, vui lòng chọn ảnh nhỏ hơn");
        public static readonly Response LicensePlateServiceTimeout       = new Response("06-005-004-01", "Timeout xử lý hình ảnh, vui lòng thử lại");
        public static readonly Response LicensePlateServiceUnavailable  = new Response("06-005-005-01", "Dịch vụ nhận diện biển số tạm thời không khả dụng");
        public static readonly Response LicensePlateNotFound             = new Response("06-005-006-01", "Không nhận diện được biển số");

        // Lỗi ngân hàng (tra cứu theo mã hình thức thanh toán + mã lỗi)
        private static readonly Dictionary<string, string> BritetorBankErrors = new Dictionary<string, string>
        {
            { "001", "Không thể kết nối đến máy chủ" },
            { "807", "Sai định dạng"},
            { "808", "SessionID không đúng"},
            { "809", "Không tạo được tài khoản một lần"},
            { "810", "Không tìm được tài khoản ghi có cho tài khoản một lần"},
            { "811", "Truy vấn thông tin tên chủ tài khoản xảy ra lỗi"},
            { "812", "Truy vấn thông tin tài khoản ảo xảy ra lỗi"},
            { "813", "Mã giao dịch đã tồn tại"},
            { "814", "Không tìm thấy mã đối tác"},
            { "815", "Không tìm thấy suffix"},
            { "816", "Không tìm thấy mã posId"},
            { "817", "Lỗi khi tạo mã QR"},
            { "818", "Tài khoản một lần không tồn tại"},
            { "819", "Tài khoản một lần có trạng thái không hợp lệ. Hợp lệ phải là INIT"},
            { "820", "Số tiền yêu cầu giao dịch bị lệch quá giới hạn so với số tiền lúc tạo tài khoản một lần"},
            { "821", "ReqID bị trùng lặp"},
            { "822", "Không tìm thấy thông tin merchantId"},
            { "823", "Không tìm thấy thông tin merchantName"},
            { "824", "ChannelID không đúng"},
            { "825", "Số tiền của giao dịch hoàn không đúng"},
            { "826", "Lỗi trong T24 trùng seaTokenKey"},
            { "827", "Lỗi trong T24 trả response không đúng định dạng"},
            { "828", "Product và Category của tài khoản không được phép giao dịch"},
            { "829", "Trạng thái của tài khoản không hợp lệ. Hợp lệ phải là ACTIVE"},
            { "830", "Tài khoản bị chặn ghi có"},
            { "831", "DebitAccount và TokenCard không được null/rỗng cùng lúc"},
            { "832", "Kênh truyền nhận có trạng thái không hợp lệ. Hợp lệ phải là ACTIVE"},
            { "833", "Số tiền phải lớn hơn số tiền tối thiểu được cấu hình"},
            { "834", "Sai chữ ký số"},
            { "835", "Ngày From và To không đúng logic"},
            { "836", "Không tìm thấy thông tin giao dịch theo pos_id"},
            { "837", "Hệ thống đang bảo trì, vui lòng quay lại sau"},
            { "838", "Trang truy vấn không tồn tại"},
            { "839", "Quá giới hạn truy vấn cho phép"},
            { "840", "Giao dịch chưa được thanh toán"}
        };

        /// <summary>
        /// Keys here are not all three digits. "01" is padded to the same code as "001", so only
        /// one of them is kept after registration: "01", the code the bank answers when it has no
        /// such transaction, comes first so that it is the one kept.
        /// </summary>
        private static readonly Dictionary<string, string> MbBankErrors = new Dictionary<string, string>
        {
            { "01", "Không tìm thấy giao dịch" },
            { "001", "Không thể kết nối đến máy chủ" },
            { "101", "Không có quyền truy cập" },
            { "404", "QR đã được tạo trước đó" },
            { "410", "Phiên làm việc hết hạn" },
            { "484", "Công ty chưa được phê duyệt hoặc đã bị hủy" },
            { "485", "Điểm bán không hợp lê" },
            { "486", "Điểm bán chưa được phê duyêt hoặc đã bị hủy" },
            { "492", "Công ty không hợp lê" },
            { "500", "Chưa rõ nguyên nhân" }
        };

        /// <summary>
        /// Static field initializers run in declaration order before this body, including every
        /// catalog entry and both bank tables. So Registry already holds the catalog and the tables
        /// are filled when registration starts. Registry is declared before the first entry; an
        /// entry declared above it would find it null in the constructor, and type initialization
        /// would fail.
        /// </summary>
        static Response()
        {
            // The Britetor table is registered before MB. Within each table, when two keys
            // normalize to the same code, only the first one enumerated is kept.
            RegisterBankErrors(ApiBankBritetor, BritetorBankErrors);
            // The two tables use different prefixes, so a key from one can never replace a code
            // from the other.
            RegisterBankErrors(ApiBankMb, MbBankErrors);
        }

        private static void RegisterBankErrors(string apiPrefix, Dictionary<string, string> errors)
        {
            foreach (var entry in errors)
            {
                // Keys shorter than three characters are left-padded, so "01" becomes "001". In
                // the MB table that is the same code as the "001" entry, so only the first of the
                // two ("01") survives the ContainsKey check.
                string yyy = NormalizeYyy(entry.Key);
                // For Britetor key 807 this gives code 03-006-807-01 and message [Lỗi ngân hàng:
                // 807] : Sai định dạng. The message keeps the raw key, so the MB entry kept for
                // 03-007-001-01 reads [Lỗi ngân hàng: 01] : Không tìm thấy giao dịch.
                string code = $"{apiPrefix}-{yyy}-01";
                string message = $"[Lỗi ngân hàng: {entry.Key}] : {entry.Value}";
                // The constructor writes through the dictionary indexer and would overwrite an
                // existing code, so this check is what keeps the first of two colliding keys. The
                // new instance needs no variable because the constructor stores it in Registry.
                if (!Registry.ContainsKey(code))
                    new Response(code, message);
            }
        }

        /// <summary>
        /// Maps a bank error code to a Response. The paymentBank value must match BankBritetor or
        /// BankMb exactly, including case. Null or any other value falls to the default branch.
        /// </summary>
        public static Response GetBankResponse(string errorCode, string paymentBank)
        {
            string apiPrefix;
            switch (paymentBank)
            {
                case BankBritetor: apiPrefix = ApiBankBritetor; break;
                case BankMb:  apiPrefix = ApiBankMb;  break;
                default:
                    // An unsupported payment bank returns a fixed code under the Britetor API
                    // prefix with middle segment "000". GetOrCreate returns an existing entry if
                    // that code is already registered, so the message shown is whichever was
                    // registered first.
                    return GetOrCreate("03-006-000-01", "Hình thức thanh toán chưa được hỗ trợ");
            }

            // With BankBritetor and a null or empty errorCode this yields 03-006-000-01, the same
            // code the default branch returns, so both paths resolve to one shared entry.
            string yyy = NormalizeYyy(errorCode);
            string code = $"{apiPrefix}-{yyy}-01";

            // A code from a table returns the instance registered at startup. For example, MB with
            // errorCode "1" pads to 001 and returns the entry registered from key "01".
            if (Registry.TryGetValue(code, out Response registered))
                return registered;

            // A code in neither table, for example MB error 999, gets the message [Lỗi ngân hàng:
            // 999] : Mã lỗi chưa được khai báo (ERR_CODE:999). N/A replaces a null or empty code
            // only in this text, not in the key.
            string displayCode = string.IsNullOrEmpty(errorCode) ? "N/A" : errorCode;
            string message = $"[Lỗi ngân hàng: {displayCode}] : Mã lỗi chưa được khai báo (ERR_CODE:{displayCode})";
            // GetOrCreate adds the new entry to Registry, so later calls with the same code return
            // that same instance. It also stays visible through FromCode and All for the rest of
            // the process.
            return GetOrCreate(code, message);
        }

        /// <summary>
        /// Builds the third code segment from a bank error code. Null or empty becomes 000, shorter
        /// codes are left-padded with zeros ("7" becomes 007, "01" becomes 001), and codes of three
        /// or more characters pass through unchanged, so "1234" gives a four-character segment.
        /// Nothing is trimmed or checked for digits.
        /// </summary>
        private static string NormalizeYyy(string errorCode)
        {
            if (string.IsNullOrEmpty(errorCode)) return "000";
            if (errorCode.Length < 3) return errorCode.PadLeft(3, '0');
            return errorCode;
        }

        /// <summary>
        /// Code and Message are set only in the constructor and cannot change afterwards, so an
        /// instance found in Registry always matches its key.
        /// </summary>
        public string Code { get; }
        public string Message { get; }

        /// <summary>
        /// Being private, instances come only from this class: the static fields,
        /// RegisterBankErrors and GetOrCreate. The indexer assignment replaces any entry already
        /// stored under the same code, so lookups return the last instance built for a code.
        /// </summary>
        private Response(string code, string message)
        {
            Code = code;
            Message = message;
            Registry[code] = this;
        }

        /// <summary>
        /// Returns the registered instance when the code exists and then ignores the message
        /// argument. Otherwise it builds and registers a new entry. Because it is internal, code
        /// elsewhere in the same assembly can add entries with any code.
        /// </summary>
        internal static Response GetOrCreate(string code, string message)
        {
            if (Registry.TryGetValue(code, out Response existing))
                return existing;
            return new Response(code, message);
        }

        /// <summary>
        /// Returns null for an unknown code. A null code makes Dictionary.TryGetValue throw
        /// ArgumentNullException instead of returning null.
        /// </summary>
        public static Response FromCode(string code)
        {
            return Registry.TryGetValue(code, out Response r) ? r : null;
        }

        public static string GetMessage(string code)
        {
            // An unknown code gives a fallback text that embeds it, for example Mã không xác định
            // (99-999-999-01). As in FromCode, a null code throws.
            return Registry.TryGetValue(code, out Response r) ? r.Message : $"Mã không xác định ({code})";
        }

        /// <summary>
        /// Returns the last two characters without checking the format or whether the code is
        /// registered: "02-003-006-02" gives "02" and "abc" gives "bc". Null, empty or
        /// one-character input is treated as the error type.
        /// </summary>
        public static string GetTypeCode(string code)
        {
            if (string.IsNullOrEmpty(code) || code.Length < 2) return TypeError;
            return code.Substring(code.Length - 2);
        }

        /// <summary>
        /// These check only the suffix. So every bank entry, which always ends -01, reports
        /// IsError, and a code ending in none of -00, -01 or -02 makes all three false.
        /// </summary>
        public bool IsSuccess => Code.EndsWith($"-{TypeSuccess}");
        public bool IsError => Code.EndsWith($"-{TypeError}");
        public bool IsWarning => Code.EndsWith($"-{TypeWarning}");

        /// <summary>
        /// Exposes the live registry, not a snapshot, so entries that GetBankResponse or
        /// GetOrCreate create later appear here too.
        /// </summary>
        public static IReadOnlyDictionary<string, Response> All => Registry;

        public override string ToString()
        {
            // Produces the code in brackets followed by the message, for example [00-000-001-00]
            // Thành công.
            return $"[{Code}] {Message}";
        }

        /// <summary>
        /// These texts are const, so they are inlined wherever they are used. Another assembly that
        /// reads one keeps the old text until it is recompiled, while the catalog entries here pick
        /// up a change directly.
        /// </summary>
        public const string MsgCommandInvalid = "Command is invalid!";
        
        public const string MsgInvalidLogCode = "Mã log không hợp lệ";

        public const string MsgNoMatchingLog = "Không có log thỏa mãn";
        public const string MsgApiConnectionFailed = "Không thể kết nối tới bên cung cấp api tích hợp";
        public const string MsgProviderUnavailable = "Không thể kết nối tới server của nhà cung cấp";
        public const string MsgProviderSystemError = "Có lỗi xảy ra từ bên phía hệ thống nhà cung cấp";
        public const string MsgTcpConnectionLost = "Connection closed before ACK received.";

        public const string MsgTokenEmpty = "Token trống";
        public const string MsgTokenInvalid = "Token không hợp lệ";
        public const string MsgAuthConfigMissing = "Không thể xác nhận phiên làm việc vì thiếu cấu hình xác thực tới trung tâm";
        
        public const string MsgTransactionInProgress = "Giao dịch đang thực hiện, không thể thực hiện định danh";
        public const string MsgLoyaltyAccountDisabled = "Tài khoản không sử dụng tích điểm";
        public const string MsgTransactionNoPermission = "Giao dịch đang thực hiện không có quyền hủy";
        public const string MsgPresetNoTransactionType = "Không thể tiến hành đặt lệnh ra vòi do chưa lựa chọn loại giao dịch";
        public const string MsgPresetMissingIdentity = "Thiếu thông tin định danh";
        public const string MsgPresetNotIdentified = "Không thể thực hiện trả hàng khi chưa định danh";
        public const string MsgPresetExisted = "Đã có lệnh tại cột bơm";
        public const string MsgPresetAlreadySent = "Đã đặt lệnh ra cột vui lòng chờ hệ thống xử lý";
        
        public const string MsgNoWorkShiftOpen = "Không có ca nào đang mở";
        public const string MsgQuotaExceededOrder = "Vượt quá hạn mức của đơn hàng";
        public const string MsgQuotaExceededQuantity = "Vượt hạn mức Hợp đồng: số lít";
        public const string MsgQuotaExceededAmount = "Vượt hạn mức Hợp đồng: số tiền còn có thể trả 0.";
        public const string MsgQuotaExceededRefund = "Vượt quá hạn mức trả hàng";
        public const string MsgEscAccessFailed = "Truy cập đến ESC thất bại";
        public const string MsgInvoicePermissionDenied = "Cửa hàng không có quyền phát hành hóa đơn điện tử!";
        public const string MsgInvoiceAlreadyExported = "Log bơm đã được hệ thống xuất hóa đơn";
        public const string MsgPaymentAlreadyCompleted = "Log bơm đã được thanh toán";
        public const string MsgPumpLogProcessedByOther = "Log bán đang được xử lý bởi người khác";
        public const string MsgLogProcessedByOther = "Log đang được người khác xử lý";
        public const string MsgPumpNotSelected = "Chưa chọn vòi thực hiện giao dịch";
        public const string MsgPaymentTypeUnknown = "Không xác định được hình thức thanh toán để tính chiết khấu";
        public const string MsgPaymentHubUnavailable = "Không thể kết nối đến BRITETOR_PAYMENT_HUB";
        public const string MsgMinAmountNotMet = "Số tiền tối thiểu để giao dịch là 1.000 VND";
        public const string MsgNoProductSelected = "Vui lòng chọn mặt hàng để thực hiện giao dịch";
        public const string MsgNoAmountEntered = "Vui lòng nhập số tiền hoặc lượng để giao dịch";
        
        public const string MsgInvoiceInfoNotFound = "Không tìm thấy thông tin hóa đơn trong bộ nhớ tạm";
        public const string MsgInvoiceInfoSaved = "Lưu thông tin hóa đơn vào bộ nhớ tạm thành công";
        public const string MsgInvoiceInfoLoaded = "Lấy thông tin hóa đơn thành công";
        
        public const string MsgAgasDisconnected = "Mất kết nối với agas";
        public const string MsgAgasSendCommandFailed = "Gửi lệnh xuống agas thất bại";
        public const string MsgAgasLogonFailed = "Logon failed";
        public const string MsgAgasConfigFailed = "Lấy cấu hình vòi từ Agas thất bại";
        public const string MsgPumpConfigNotLoaded = "Chưa lấy được cấu hình vòi";
        public const string MsgStopRefundFailed = "Kết thúc trả hàng thất bại";
        public const string MsgRefundInProgress = "Tiến hành hoàn tiền cho giao dịch";
        public const string MsgPumpOutOfWorkShift = "Vòi này không thể sử dụng tiếp ở ca tiếp theo!";
        public const string MsgPresetCancelledByPump = "Nhận lệnh hủy từ cột bơm, tiến hành kết thúc quy trình";
        public const string MsgRefundNotAvailable = "Không thể hoàn tiền cho giao dịch này";
        public const string MsgQuotaExpired = "Giao dịch hết hạn vui lòng thực hiện lại";
        public const string MsgPresetCodeInvalid      = "Mã lệnh đặt không hợp lệ";
        public const string MsgOrderPresetDataNotFound = "Không tìm thấy thông tin đặt lệnh cho đơn hàng này";
        public const string MsgPumpNotFound            = "Không tìm thấy thông tin cột bơm";
        
        
        public const string MsgWorkShiftInfoMissing = "Thiếu thông tin ca bán hàng";
        public const string MsgConfigUpdated = "Cấu hình mới được cập nhật, vui lòng cập nhật lại";
        
        public const string MsgTransactionAlreadyExists = "Chứng từ đã được tạo trước đó";
        /// <summary>
        /// Unlike the other message constants, this one holds a {0} composite-format slot, so its
        /// text is incomplete until a value is formatted into it.
        /// </summary>
        public const string MsgInvoiceExportError = "Xuất hóa đơn trả hàng lỗi: {0}";
        public const string MsgTaxNumberInvalid = "Mã số thuế không đúng định dạng!";
        public const string MsgAddressEmpty = "Địa chỉ trống";
        public const string MsgCustomerNameEmpty = "Tên khách hàng trống";
        public const string MsgProductPriceNotFound = "Không có giá hàng hóa";
        public const string MsgQuantityTooSmall = "Số lượng tạo chứng từ < 0.01";
        public const string MsgWorkShiftNotFound = "Giao dịch không nằm trong ngày giờ đóng mở ca/ Không tìm thấy ca tại ZALTALIO.";
        public const string MsgWorkShiftClosed = "Ca tại ZALTALIO đang đóng!";
        public const string MsgStoreNotIdentified = "Không xác định được cửa hàng xăng dầu";
        public const string MsgCompanyNotIdentified = "Không xác định được Company từ CHXD";

        /// <summary>
        /// The success texts are grouped here and used by the -00 entry of each matching group in
        /// the catalog above.
        /// </summary>
        public const string MsgConnectionSuccess = "Kết nối thành công";
        public const string MsgAuthSuccess = "Xác thực thành công";
        public const string MsgIdentifySuccess = "Định danh thành công";
        public const string MsgLoyaltySuccess = "Gửi tích điểm thành công";
        public const string MsgPresetSuccess = "Đặt lệnh thành công";
        public const string MsgQuotaValid = "Lấy hạn mức từ trung tâm thành công";
        public const string MsgInvoiceSuccess = "Tạo hóa đơn thành công";
        public const string MsgPaymentSuccess = "Thanh toán thành công";
        public const string MsgAssignSuccess = "Gán log thành công";
        public const string MsgQrSuccess = "Tạo QR thành công";
        public const string MsgOrderSuccess = "Tạo đơn hàng thành công";
        public const string MsgInvoiceInfoSuccess = "Lưu thông tin hóa đơn thành công";
        public const string MsgAgasSuccess = "Kết nối Agas thành công";
        public const string MsgPumpSuccess = "Thao tác vòi bơm thành công";
        public const string MsgConfigSuccess = "Cập nhật cấu hình thành công";
        public const string MsgZaltalioInvoiceSuccess = "Tạo chứng từ thành công";

        /// <summary>
        /// These values are the final code segment. GetTypeCode falls back to TypeError, and the Is
        /// properties put a hyphen before each value, so only a whole final segment matches: "-01"
        /// does not match inside "-001".
        /// </summary>
        public const string TypeSuccess = "00";
        public const string TypeError = "01";
        public const string TypeWarning = "02";
    }
}
