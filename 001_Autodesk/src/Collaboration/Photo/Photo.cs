/*
 * Reads the GPS tags stored in an image file's metadata into a Photo, then turns them into
 * DesignScript geometry. ByFilePath is the only public way to create a Photo: it loads the image,
 * checks each GPS tag id, decodes the rational values into doubles and reference letters, then
 * releases the image. Location passes the stored longitude and latitude through a MapGuide
 * coordinate transform to build a Point. Direction and Angle use only the stored heading. Any tag
 * missing from the file leaves its property at 0 or null.
 */
using System;
using System.Text;
using System.IO;
using System.Drawing;
using System.Drawing.Imaging;


using DSGeometry = Autodesk.DesignScript.Geometry;


using OSGeo.MapGuide;

namespace Collaboration.Photo
{
    public class Photo
    {
        // Private Properties
        //_path The Path of the image in the save in the computer
        private string m_path;
        private Image m_image;

        /// <summary>
        /// Latitude and longitude are held as signed decimal degrees once decoded. Altitude is held
        /// unsigned, since its ref is stored but never applied to the value.
        /// </summary>
        private double m_GpsLatitude;
        private double m_GpsLongitude;
        private double m_GpsAltitude;

        /// <summary>
        /// Each of these holds the first byte of its tag as a one-character string, except the
        /// altitude ref, which holds that byte written as a decimal number.
        /// </summary>
        private string m_GpsLongitudeRef;
        private string m_GpsLatitudeRef;
        private string m_GpsAltitudeRef;

        private double m_GpsImgDir;
        private string m_GpsImgDirRef;

        private string _path
        {
            get
            {
                return m_path;
            }
            set
            {
                m_path = value;
            }
        }

        private Image _image
        {
            get
            {
                return m_image;
            }
            set
            {
                m_image = value;
            }
        }

        // Public Properties
        public double GpsLatitude
        {
            get
            {
                return m_GpsLatitude;
            }
            set
            {
                m_GpsLatitude = value;
            }
        }
        public double GpsLongitude
        {
            get
            {
                return m_GpsLongitude;
            }
            set
            {
                m_GpsLongitude = value;
            }
        }
        public double GpsAltitude
        {
            get
            {
                return m_GpsAltitude;
            }
            set
            {
                m_GpsAltitude = value;
            }
        }
        public string GpsLongitudeRef
        {
            get
            {
                return m_GpsLongitudeRef;
            }
            set
            {
                m_GpsLongitudeRef = value;
            }
        }
        public string GpsLatitudeRef
        {
            get
            {
                return m_GpsLatitudeRef;
            }
            set
            {
                m_GpsLatitudeRef = value;
            }
        }
        public string GpsAltitudeRef
        {
            get
            {
                return m_GpsAltitudeRef;
            }
            set
            {
                m_GpsAltitudeRef = value;
            }
        }
        public double GpsImgDir
        {
            get
            {
                return m_GpsImgDir;
            }
            set
            {
                m_GpsImgDir = value;
            }
        }
        public string GpsImgDirRef
        {
            get
            {
                return m_GpsImgDirRef;
            }
            set
            {
                m_GpsImgDirRef = value;
            }
        }

        /// <summary>
        /// Kept private so that every Photo comes from ByFilePath, with all GPS fields starting at
        /// their defaults.
        /// </summary>
        private Photo(string path)
        {
            _path = path;
        }

        /// <summary>
        /// Decodes three unsigned rationals (degrees, minutes, seconds), each an 8-byte
        /// numerator/denominator pair, and signs the sum from the first byte of the ref tag. For
        /// example, 40/1, 30/1 and 3600/100 give 40 + 30/60 + 36/3600 = 40.51, and a ref of "S"
        /// makes it -40.51.
        /// </summary>
        private static double ExifGpsToDouble(PropertyItem propItemRef, PropertyItem propItem)
        {
            //input: ExifGPS inputs
            //output: double (+-180)

            double degree = System.BitConverter.ToUInt32(propItem.Value, 0);
            double divisor = System.BitConverter.ToUInt32(propItem.Value, 4);
            // The operands are doubles, so a zero denominator yields NaN or Infinity instead of
            // throwing.
            double degree_d = degree / divisor;

            double minute = System.BitConverter.ToUInt32(propItem.Value, 8);
            double divisor_minute = System.BitConverter.ToUInt32(propItem.Value,12);
            double minute_d = minute/divisor_minute;

            double second = System.BitConverter.ToUInt32(propItem.Value, 16);
            double divisor_second = System.BitConverter.ToUInt32(propItem.Value,20);
            double second_d = second/divisor_second;

            double output = (degree_d) + (minute_d / 60.0) + (second_d / 3600.0);

            // Only the first byte of the ref tag is read. Any value other than "S" or "W" leaves
            // the result positive.
            string refstr = System.Text.Encoding.ASCII.GetString(new byte[1] { propItemRef.Value[0] });
            if (refstr == "S" || refstr == "W")
                output *= -1;
            return output;
        }

        //Public Methods
        /// <summary>
        /// Constructor of Photo, use Photo.ByFilePath(string path) in your DynamoScript.
        /// </summary>
        /// <param name="path"></param>
        /// <returns name="photo">A instance of Photo</returns>
        /// <search>
        /// Photo,DroneImage
        /// </search>
        public static Photo ByFilePath(string path)
        {

            PropertyItem PropItem_direction = null;
            PropertyItem PropItem_directionref = null;

            PropertyItem PropItem_latitude_ref = null;
            PropertyItem PropItem_latitude = null;
            PropertyItem PropItem_longitude_ref = null;
            PropertyItem PropItem_longitude = null;
            PropertyItem PropItem_altitude_ref = null;
            PropertyItem PropItem_altitude = null;

            
            Photo photo = new Photo(path);

            Image propImage = Image.FromFile(path);

            // The tag list is captured once so that each Array.Exists check below calls
            // GetPropertyItem only for a tag the file actually contains.
            PropertyItem[] propertyList = propImage.PropertyItems;

            // TagGPSLatitudeRef
            if (Array.Exists(propertyList, prop => prop.Id == 0x0001))
            {
                // The ref tag is read before tag 0x0002 because that tag's decode takes
                // PropItem_latitude_ref to choose the sign.
                PropItem_latitude_ref = propImage.GetPropertyItem(0x0001);
                photo.GpsLatitudeRef = Encoding.ASCII.GetString(new byte[1] { PropItem_latitude_ref.Value[0] });
            }

            // TagGPSLatitude
            if (Array.Exists(propertyList, prop => prop.Id == 0x0002))
            {
                PropItem_latitude = propImage.GetPropertyItem(0x0002);
                photo.GpsLatitude = Photo.ExifGpsToDouble(PropItem_latitude_ref, PropItem_latitude);
            }

            // TagGPSLongitudeRef
            if (Array.Exists(propertyList, prop => prop.Id == 0x0003))
            {
                // Longitude follows the same order as latitude, with the ref read first so the
                // decode of 0x0004 can use it for the sign.
                PropItem_longitude_ref = propImage.GetPropertyItem(0x0003);
                photo.GpsLongitudeRef = Encoding.ASCII.GetString(new byte[1] { PropItem_longitude_ref.Value[0] });
            }

            // TagGPSLongitude
            if (Array.Exists(propertyList, prop => prop.Id == 0x0004))
            {
                PropItem_longitude = propImage.GetPropertyItem(0x0004);
                photo.GpsLongitude = Photo.ExifGpsToDouble(PropItem_longitude_ref, PropItem_longitude);
            }

            // TagGPSAltitudeRef
            if (Array.Exists(propertyList, prop => prop.Id == 0x0005))
            {
                PropItem_altitude_ref = propImage.GetPropertyItem(0x0005);
                // The byte is stored as digits, for example "0" or "1", rather than as a letter
                // like the other refs.
                photo.GpsAltitudeRef = Convert.ToString(PropItem_altitude_ref.Value[0]);
            }

            // TagGPSAltitude
            if (Array.Exists(propertyList, prop => prop.Id == 0x0006))
            {
                PropItem_altitude = propImage.GetPropertyItem(0x0006);
                // Casting the numerator makes this a floating-point division. For example,
                // 12345/100 gives 123.45.
                photo.GpsAltitude = (double)System.BitConverter.ToUInt32(PropItem_altitude.Value, 0) / System.BitConverter.ToUInt32(PropItem_altitude.Value,4);
            }

            // TagGPSImgDir
            if (Array.Exists(propertyList, prop => prop.Id == 0x0011))
            {
                PropItem_direction = propImage.GetPropertyItem(0x0011);
                // The heading is a single rational in degrees. Its ref is read after it because
                // this decode does not depend on the ref.
                photo.GpsImgDir = (double)System.BitConverter.ToUInt32(PropItem_direction.Value, 0) / System.BitConverter.ToUInt32(PropItem_direction.Value, 4);
            }

            // TagGPSImgDirRef
            if (Array.Exists(propertyList, prop => prop.Id == 0x0010))
            {
                PropItem_directionref = propImage.GetPropertyItem(0x0010);
                photo.GpsImgDirRef = Encoding.ASCII.GetString(new byte[1] { PropItem_directionref.Value[0] });
            }

            // Disposing releases the image file that Image.FromFile holds open. Every value has
            // already been copied into photo, so nothing read later depends on propImage.
            propImage.Dispose();
            return photo;
        }

        /// <summary>
        /// Get the location of the stored camera
        /// </summary>
        /// <param name="photo">A instance of Photo.</param>
        /// <params name="CurrentSytemCOde">The coordinate  system - format EPSG:3765 or NZGD2000... For more reference check the MgCordiante catelogue</params>
        /// <returns name="Location">The Location of the camera in DesginScript as a Point at the same coordinate as the Civil3D file</returns>
        /// <search>
        /// Photo,Location,Photoshoot
        /// </search>
        public static DSGeometry.Point Location(Photo photo, string CurrentSytemCode)
        {
            // The catalog lookups resolve both the caller's code and "LL84" into coordinate system
            // objects from the same dictionary.
            MgCoordinateSystemFactory factory = new MgCoordinateSystemFactory();
            MgCoordinateSystemCatalog catalog = factory.GetCatalog();
            MgCoordinateSystemDictionary dictionary = catalog.GetCoordinateSystemDictionary();
            MgCoordinateSystem src = dictionary.GetCoordinateSystem(CurrentSytemCode);
            MgCoordinateSystem dst = dictionary.GetCoordinateSystem("LL84");

            // LL84 is passed as the first (source) argument, so the transform maps
            // longitude/latitude into the system named by CurrentSytemCode, despite the variable
            // names.
            MgCoordinateSystemTransform xform = factory.GetTransform(dst, src);

            MgCoordinate location = null;
            //Ignore altitude Convertions

            location = xform.Transform(photo.GpsLongitude, photo.GpsLatitude);

            // The altitude is passed through unchanged in the Z coordinate, with no datum or unit
            // conversion and no sign from GpsAltitudeRef.
            return DSGeometry.Point.ByCoordinates(location.X, location.Y, photo.GpsAltitude);
        }

        /// <summary>
        /// Get the camera orientation vector.
        /// </summary>
        /// <param name="photo">A instance of Photo.</param>
        /// <returns name="Direction">A DesignScript Vector.</returns>
        /// <seearch>
        /// Photo,Direction
        /// </seearch>
        public static DSGeometry.Vector Direction(Photo photo)
        {
            // Heading 0 is taken as the drawing's +Y axis. The heading runs clockwise (90 is
            // east, +X), so the vector is rotated about Z by -GpsImgDir degrees.
            return DSGeometry.Vector.ByCoordinates(0, 1, 0).Rotate(DSGeometry.Vector.ZAxis(), -photo.GpsImgDir);
        }

        /// <summary>
        /// Get the camera orientation angle.
        /// </summary>
        /// <param name="photo">A instance of Photo.</param>
        /// <returns name="Angle">The camera direction in degrees.</returns>
        /// <seearch>
        /// Photo,Angle
        /// </seearch>
        public static double Angle(Photo photo)
        {
            // Returns the raw stored heading without wrapping or applying GpsImgDirRef. It is 0
            // when the file had no heading tag.
            return photo.GpsImgDir;
        }

    }
}
