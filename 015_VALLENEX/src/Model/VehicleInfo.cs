/*
 * Holds a vehicle's licence id, buyer and five classification enums, each built by casting a raw
 * integer to its enum type. The six-argument constructor fills everything except buyer. The
 * three-argument constructor sets only the subject, drive and licence types, leaving licenseId,
 * licenseColor, vehicleType and buyer at their defaults.
 */
using System;

namespace VALLENEX.Model {
    public class VehicleInfo
    {
        public string licenseId { get; set; }
        public VALLENEX.Model.DriveType driveType { get; set; }
        public VALLENEX.Model.LicenseColor licenseColor { get; set; }
        public VALLENEX.Model.SubjectType subjectType { get; set; }
        public VALLENEX.Model.LicenseType licenseType { get; set; }
        public VALLENEX.Model.VehicleType vehicleType { get; set; }
        public string buyer { get; set; }
        
        public VehicleInfo() { }
        public VehicleInfo(string _licenseId, int _driveType, int _licenseColor, int _subjectType, int _licenseType, int _vehicleType) {
            try {
                this.licenseId = _licenseId;
                // Each int is cast straight to its enum without checking that it matches a defined
                // member.
                this.driveType = (DriveType)_driveType;
                this.licenseColor = (LicenseColor)_licenseColor;
                this.subjectType = (SubjectType)_subjectType;
                this.licenseType = (LicenseType)_licenseType;
                this.vehicleType = (VehicleType)_vehicleType;
            } catch (Exception) { }            
        }
        /// <summary>
        /// The argument order differs from the other constructor: subject type comes first here,
        /// then drive type, then licence type.
        /// </summary>
        public VehicleInfo(int _subjectType, int _driveType, int _licenseType)
        {
            try
            {
                this.subjectType = (SubjectType)_subjectType;
                this.driveType = (DriveType)_driveType;
                this.licenseType = (LicenseType)_licenseType;
            }
            catch (Exception) { }
        }
    }
    
}
