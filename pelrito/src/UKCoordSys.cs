/*
 * Converts between latitude/longitude/altitude and grid eastings/northings/height for one selected
 * coordinate system at a time. SetCoordSystem picks the system number and fills the shared
 * projection fields (scale, origin angles, false origin, ellipsoid). For system 1 it also sets the
 * correction file path. LatLngAltToENZ and ENZToLatLngAlt then dispatch on that number to private
 * routines. System 1 projects with the Transverse Mercator series and adds an east/north/height
 * shift interpolated from a binary grid file. Systems 2 and 3 use the plain series, system 2 with
 * a fixed extra offset; 4 scales degrees by 100000; 5 uses UTM. The inverse routines find latitude
 * by iterating on the meridian arc, then apply the inverse series.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Xml.Serialization;

namespace pelrito
{
    /// <summary>
    /// State is per instance. SetCoordSystem overwrites the fields below and every conversion reads
    /// them, so conversions always use whatever system was set last.
    /// </summary>
    public class UKCoordSys
    {
        /// <summary>
        /// Path of the binary shift grid, read on every system-1 conversion. Only SetCoordSystem(1)
        /// sets it, either to the given path or to its OSTN15-named sibling.
        /// </summary>
        private string _sCorrectionFile;
        //Ellipsoid and Grid Projection definitions 
        //Grid False Origin 
        private Double NGSF; //; Scale Factor 
        /// <summary>
        /// Origin angles are held in radians, because they are subtracted from radian latitudes and
        /// longitudes in the series and in the meridian arc.
        /// </summary>
        private Double NGLAT; //; latitude of grid origin
        private Double NGLNG; //; Longitude of grid origin
        /// <summary>
        /// Added to the series output in metres. NGE is added to the easting and NGN to the
        /// meridian arc; the inverse routines subtract them back out.
        /// </summary>
        private Double NGE; //; True Origin Easting
        private Double NGN; //; True Origin Northing
        private Double NGSM; //; Semi Major axis of Earth, Metres
        /// <summary>
        /// e² is used directly and also to derive the semi-minor axis b = sqrt(a² − a²e²) inside
        /// each routine.
        /// </summary>
        private Double NGECC; //; First Eccentricity squared

        /// <summary>
        /// Stays 0 until SetCoordSystem succeeds with 1–5. With 0 or any other value, both public
        /// conversions return false with zeroed outputs and the altitude passed through.
        /// </summary>
        private int _iSystem = 0;
        /// <summary>
        /// When true, selects the finer grid layout and applies the interpolated height shift. When
        /// false, uses the coarser layout and leaves height untouched.
        /// </summary>
        private bool _bOSTN15 = false;
        /// <summary>
        /// Replaced by SetCoordSystem(5) with text taken from the file name. Its last character
        /// gives the hemisphere and the rest gives the zone number.
        /// </summary>
        private string _sUTMZone = "34N";

        //Function to convert 
        //Latitude and Longitude to OSTN02 Eastings and Northings
        //WGS84 to OSGB Eastings and Northings using OSTN02
        private bool LatLngToOSTN02(double dLat, double dLng, double dAlt,
                                    out double dE, out double dN, out double dZ)
        {
            // Works in two stages. The Transverse Mercator series turns the radian
            // latitude/longitude into provisional grid coordinates dX/dY using the NG fields. Then
            // the four file records around dX/dY are read, and their shifts are interpolated and
            // added. Always returns true; a missing file throws from File.Open instead.
            Double dN1; Double dN2; Double dN3; Double dN4; //; Northing terms
            Double dX; //; Grid coordinates before the shift
            Double dY;
            Double dLatR; //Lat as radians;
            Double dLngR;


            //Step1 convert lat and long to radians
            dLatR = dLat * Math.PI / 180;
            dLngR = dLng * Math.PI / 180;

            //Step2 Calculate E and N of input coordinate
            //a is the Semi Major Axis,  and b the semi-Minor axis
            //e this first eccentricity 

            Double dB_SemiMinor = Math.Sqrt( Math.Pow(NGSM,2) - Math.Pow(NGSM,2) * NGECC);
            // n = (a−b)/(a+b) drives the meridian-arc series below. Since n is small, the n² and
            // n³ terms are small corrections to the leading term.
            Double dn = (NGSM - dB_SemiMinor) / (NGSM + dB_SemiMinor); 

            Double dNu = (NGSM * NGSF * Math.Pow((1 - NGECC * Math.Pow( (Math.Sin(dLatR)), 2 ) ) , -0.5 )); 
                            // Radius of curvature in the prime vertical plane * Fo

            Double drho = NGSM * NGSF * (1 - NGECC) * Math.Pow((1-NGECC * Math.Pow(Math.Sin(dLatR), 2 )) , -1.5 ) ;    
                            // Radius of curvature in the meridian plane * Fo
            
            Double dEta2 = (dNu/drho) - 1;

            // m1..m4 expand the meridian arc from NGLAT to the point, and their alternating signs
            // are combined at dM. All four must use the same dn and NGLAT, or M drifts.
            Double  dM1 = (1 + dn + 1.25 * (Math.Pow(dn,2)) + 1.25 * (Math.Pow(dn, 3))) * (dLatR - NGLAT); // Value for for m1
            Double dM2 = (3 * dn + 3 * dn * dn + 2.625 * (Math.Pow(dn, 3 ))) * Math.Sin(dLatR - NGLAT) * Math.Cos(dLatR + NGLAT); //Value for m2

            Double dM3 = (1.875 * dn * dn + 1.875 * (Math.Pow(dn, 3))) * Math.Sin(2 * (dLatR - NGLAT)) * Math.Cos(2 * (dLatR + NGLAT)); //Value for m3
            Double dM4 = (1.4583333333333333) * (Math.Pow(dn, 3)) * Math.Sin(3 * (dLatR - NGLAT)) * Math.Cos(3 * (dLatR + NGLAT)); //Value for m4

            // M comes out in metres because b·F0 multiplies a dimensionless series. It is the
            // northing along the central meridian before NGN is added.
            Double dM = dB_SemiMinor * NGSF * (dM1 - dM2 + dM3 - dM4); // Meridonal Arc M


     
		    // Northing is a polynomial in even powers of the longitude difference. N1..N4 are its
		    // coefficients for powers 0, 2, 4 and 6, combined at dY.
		    dN1 = dM + NGN; //; First term of N equation
		    dN2 = ((0.5) * dNu * (Math.Sin(dLatR) * Math.Cos(dLatR))); // Further terms 
		    dN3 = ((0.041666666666666664) * dNu * (Math.Sin(dLatR)) * (Math.Pow(Math.Cos(dLatR), 3)) * (5 - (Math.Pow(Math.Tan(dLatR), 2)) + 9 * dEta2)); 
            dN4 = (dNu/720) * (Math.Sin(dLatR)) * (Math.Pow(Math.Cos(dLatR),5)) * (61 - 58 * (Math.Pow(Math.Tan(dLatR), 2)) + (Math.Pow(Math.Tan(dLatR), 4))); 

		    //Calculate E terms
            Double dE1 = dNu * Math.Cos(dLatR); //; First term of E equation
		    // E1..E3 are the coefficients for the first, third and fifth powers of dLngDiff. dEta2
		    // = dNu/drho − 1 carries the ellipsoid's shape into the higher terms.
		    Double dE2 = (dNu / 6) * (Math.Pow(Math.Cos(dLatR), 3)) * (((dNu) / (drho)) - (Math.Pow(Math.Tan(dLatR), 2))); // Further terms
	        Double dE3 =(  (dNu / 120) * (Math.Pow(Math.Cos(dLatR), 5)) *(5 - 18 * (Math.Pow(Math.Tan(dLatR), 2)) + (Math.Pow(Math.Tan(dLatR), 4)) + 14 * dEta2 - 58 * (Math.Pow(Math.Tan(dLatR), 2)) * dEta2));

            // Radian offset from the central meridian NGLNG. At zero, dX reduces to NGE and dY to
            // M + NGN.
            Double dLngDiff = dLngR - NGLNG;

            //Calculate Eastings (E) and Northings (N)
            dX = NGE + dE1 * dLngDiff + dE2 * Math.Pow(dLngDiff, 3) + dE3 * Math.Pow(dLngDiff, 5); //Calculate Value of X
            dY = dN1 + dN2 * Math.Pow(dLngDiff, 2) + dN3 * Math.Pow(dLngDiff, 4) + dN4 * Math.Pow(dLngDiff, 6); //Calculate Y

      
            //Get the appropriate shift coordinates from the Correction File
           
            long iE;
            long iN;
            long iRec;
            long iRecD;
            long iRecA;

            short sx;
            short sy;
            short sz;

            //Parse ostn
            sData[] dShift = new sData[4];

            // Every corner starts with zero shifts and rec 0. A corner whose record falls outside
            // the file therefore contributes nothing to the interpolation.
            for (int i = 0; i < dShift.Length; i++)
            {
                dShift[i] = new sData();
            }

            Double dGridSize = 1000;
            Int64 iRecordsPerRow = 71;
            Int64 iBytesPerPoint = 4;

            // The correction file is opened read-only on every call. FileMode.Open throws if the
            // file has gone since SetCoordSystem checked it.
            FileStream fsOSTN = System.IO.File.Open(_sCorrectionFile, FileMode.Open, FileAccess.Read);
            BinaryReader brOSTN = new BinaryReader(fsOSTN);

            // Grid layout values: cell size in metres, records in one row of eastings, and record
            // size (three Int16 values). The record index and byte offset below depend on all
            // three matching the file.
            dGridSize = 5000;
            iRecordsPerRow = 141;
            iBytesPerPoint = 6;

            if (_bOSTN15)
            {
                dGridSize = 1000;
                iRecordsPerRow = 701;
                iBytesPerPoint = 6;
            }

            //determine which cell is the records are in the lookup table
            iE = (long)(dX / dGridSize);
            // The casts truncate toward zero, which picks the south-west corner cell for positive
            // coordinates. For example, dX = 412345 and dY = 287654 with 1000 m cells give iE =
            // 412 and iN = 287.
            iN = (long)(dY / dGridSize);

            iRecA = 0;
            iRecD = 0;

            // The four passes visit the corners in the order SW, SE, NE, NW: iRecD adds one column
            // east and iRecA adds one row north. The interpolation weights below assume exactly
            // this order in dShift.
            for (long i = 0; i < 4; i++)
            {
                switch (i)
                {
                    case 0:
                        iRecD = 0;
                        iRecA = 0;
                        break;
                    case 1:
                        iRecD = 1;
                        iRecA = 0;
                        break;
                    case 2:
                        iRecD = 1;
                        iRecA = 1;
                        break;
                    case 3:
                        iRecD = 0;
                        iRecA = 1;
                        break;
                }

                // Row-major record index. With the example above and 701 records per row, corners
                // 0–3 are 201599, 201600, 202301 and 202300, at byte offsets six times those.
                iRec = iE + iRecD + (iN + iRecA) * iRecordsPerRow;


                dShift[i].rec = iRec;

                // A record is skipped if its index is 0 or below, or if its start lies at or past
                // the end of the file. That corner then keeps its zero shifts.
                if (dShift[i].rec > 0 && dShift[i].rec * iBytesPerPoint < fsOSTN.Length)
                {
                    brOSTN.BaseStream.Position = dShift[i].rec * iBytesPerPoint;
                    // Each record holds three little-endian Int16 values in east, north, height
                    // order. BinaryReader reads them sequentially, so the read order must match
                    // the file.
                    sx = brOSTN.ReadInt16();
                    sy = brOSTN.ReadInt16();
                    sz = brOSTN.ReadInt16();


                    // Stored integers are divided by 1000 and offset by a fixed amount per axis,
                    // giving metres. The same decoding is repeated in OSTN02ToLatLngAlt, and both
                    // must stay identical.
                    dShift[i].shE = (Convert.ToDouble(sx) / 1000) + 100;
                    dShift[i].shN = (Convert.ToDouble(sy) / 1000) - 60;
                    dShift[i].shZ = (Convert.ToDouble(sz) / 1000) + 50;
                }
            }

            // The reader and stream are closed before the arithmetic, since nothing after the loop
            // touches the file.
            brOSTN.Close();
            fsOSTN.Close();

            //calc offset from the start
            Double dt = dX - (iE * dGridSize);
            // Offsets inside the cell, then fractions from 0 to 1. With the example, du3 = 0.345
            // and dv2 = 0.654.
            Double du2 = dY - (iN * dGridSize);

            Double du3 = dt / dGridSize;
            Double dv2 = du2 / dGridSize;


            // Bilinear weights for SW, SE, NE and NW. With du3 = 0.345 and dv2 = 0.654 they are
            // 0.2266, 0.1194, 0.2256 and 0.4284, summing to 1, so the shift is a weighted average
            // of the corners.
            Double dShiftE = ((1 - du3) * (1 - dv2) * dShift[0].shE)
                            + (du3 * (1 - dv2) * dShift[1].shE)
                            + (du3 * dv2 * dShift[2].shE)
                            + ((1 - du3) * dv2 * dShift[3].shE);


            Double dShiftN = ((1 - du3) * (1 - dv2) * dShift[0].shN)
                        + ((du3) * (1 - dv2) * dShift[1].shN)
                        + ((du3) * (dv2) * dShift[2].shN)
                        + ((1 - du3) * (dv2) * dShift[3].shN);

            Double dShiftZ = ((1 - du3) * (1 - dv2) * dShift[0].shZ)
                                + ((du3) * (1 - dv2) * dShift[1].shZ)
                                + ((du3) * (dv2) * dShift[2].shZ)
                                + ((1 - du3) * (dv2) * dShift[3].shZ);

            // The interpolated shifts are added to the projected coordinates. OSTN02ToLatLngAlt
            // subtracts shifts from the same grid to go back.
            dE = dX + dShiftE;
            dN = dY + dShiftN;
            dZ = dAlt;

            // Height is corrected only for OSTN15, by subtracting the interpolated height shift
            // from the input altitude. Otherwise dZ equals dAlt.
            if (_bOSTN15)
            {
                dZ = dZ - dShiftZ ;
            }


            return true;

        }


        //Function to convert OSTN02 Eastings and Northings to Latitude and Longitide 
        private bool OSTN02ToLatLngAlt(double dE,
                                       double dN,
                                       double dZ, 
                                       out double dLat,
                                       out double dLng,
                                       out double dAlt)
        {
            // Inverse of LatLngToOSTN02. It reads the same grid records, removes the interpolated
            // shift, and inverts the projection by iterating latitude on the meridian arc and then
            // applying the inverse series. Always returns true; a missing file throws from
            // File.Open.
            Int64 iE;
            Int64 iN;
            Int64 iRecD;
            Int64 iRecA;

            short sx;
            short sy;
            short sz;

            sData[] dShift = new sData[4];


            // Corners default to zero shifts and rec 0, so corners outside the file contribute
            // nothing.
            for (int i = 0; i < dShift.Length; i++)
            {
                dShift[i] = new sData();
            }


            Double dShiftE;
            Double dShiftN;
            Double dShiftZ;

            Double dTmpE;
            Double dTmpN;
            Double dEsq;
            Double dn;
            Double dE_Zero;
            Double dN_Zero;
            Double dNu;
            Double drho;
            Double dEta2;

            Double dP;
            Double dQ;
            Double dXv;
            Double dXw;
            Double dXx;
            Double dXy;
            Double dEe;

            long iRec;

            // Shifts start at zero. If no corner record is in range, the coordinates pass through
            // unshifted.
            dShiftE = 0;
            dShiftN = 0;
            dShiftZ = 0;

            dTmpE = dE;
            dTmpN = dN;

            Double dGridSize = 1000;

            Int64 iRecordsPerRow = 71;
            Int64 iBytesPerPoint = 4;

            FileStream fsOSTN = System.IO.File.Open(_sCorrectionFile, FileMode.Open, FileAccess.Read);
            BinaryReader brOSTN = new BinaryReader(fsOSTN);

            //OSTN02 records per row and bytes per point
            dGridSize = 5000;
            iRecordsPerRow = 141;
            iBytesPerPoint = 6;

            if (_bOSTN15)
            {
                dGridSize = 1000;
                iRecordsPerRow = 701;
                iBytesPerPoint = 6;
            }

            // The cell is chosen from the input coordinates as given, which already include the
            // shift.
            iE = (Int64)(dTmpE / dGridSize);
            iN = (Int64)(dTmpN / dGridSize);

            iRecA = 0;
            iRecD = 0;


            // Corner order and record arithmetic match LatLngToOSTN02, so the weights line up with
            // dShift[0..3].
            for (Int32 i = 0; i < 4; i++)
            {
                switch (i)
                {
                    case 0:
                        iRecD = 0;
                        iRecA = 0;
                        break;
                    case 1:
                        iRecD = 1;
                        iRecA = 0;
                        break;
                    case 2:
                        iRecD = 1;
                        iRecA = 1;
                        break;
                    case 3:
                        iRecD = 0;
                        iRecA = 1;
                        break;
                }

                iRec = iE + iRecD + (iN + iRecA) * iRecordsPerRow;

                dShift[i].rec = iRec;

                if (dShift[i].rec > 0 && dShift[i].rec * iBytesPerPoint < fsOSTN.Length)
                {
                    brOSTN.BaseStream.Position = dShift[i].rec * iBytesPerPoint;
                    sx = brOSTN.ReadInt16();
                    sy = brOSTN.ReadInt16();
                    sz = brOSTN.ReadInt16();

                    dShift[i].shE = (Convert.ToDouble(sx) / 1000) + 100;
                    dShift[i].shN = (Convert.ToDouble(sy) / 1000) - 60;
                    dShift[i].shZ = (Convert.ToDouble(sz) / 1000) + 50;

                    //Calculate Offset from grid line
                    Double dt1 = dTmpE - (iE * dGridSize);
                    // The interpolation is recomputed after each corner read. The values kept are
                    // those from the last in-range corner, and any corner not yet read at that
                    // point contributes its zero shifts.
                    Double du1 = dTmpN - (iN * dGridSize);

                    Double dUt = dt1 / dGridSize;
                    Double dv1 = du1 / dGridSize;

                    dShiftE = ((1 - dUt) * (1 - dv1) * dShift[0].shE) + (dUt * (1 - dv1) * dShift[1].shE) + (dUt * dv1 * dShift[2].shE) + ((1 - dUt) * dv1 * dShift[3].shE);

                    dShiftN = ((1 - dUt) * (1 - dv1) * dShift[0].shN) + ((dUt) * (1 - dv1) * dShift[1].shN) + ((dUt) * (dv1) * dShift[2].shN) + ((1 - dUt) * (dv1) * dShift[3].shN);

                    dShiftZ = ((1 - dUt) * (1 - dv1) * dShift[0].shZ) + ((dUt) * (1 - dv1) * dShift[1].shZ) + ((dUt) * (dv1) * dShift[2].shZ) + ((1 - dUt) * (dv1) * dShift[3].shZ);

     
                }
            }

            brOSTN.Close();
            fsOSTN.Close();

            //Remove the shift to get the grid east and north 
            dE_Zero = dTmpE - dShiftE;
            // These unshifted grid coordinates feed the inverse projection. NGN is removed in the
            // latitude guess and NGE in the easting offset of the series.
            dN_Zero = dTmpN - dShiftN;

            dEsq = Math.Sqrt(Math.Pow(NGSM, 2) - Math.Pow(NGSM, 2) * NGECC); // Semi minor axis

            // n = (a−b)/(a+b), computed from b in dEsq; it feeds the arc terms and the iteration
            // below.
            dn = (NGSM - dEsq) / (NGSM + dEsq);

            // Needed to calculate Meridian arc

            dLat = ((dN_Zero - NGN) / (NGSM * NGSF)) + NGLAT;


            // The first latitude guess treats the northing above NGN as arc length on a sphere of
            // radius a·F0. The arc M computed for that guess starts the refinement loop.
            Double dM1 = (1 + dn + 1.25 * (Math.Pow(dn, 2)) + 1.25 * (Math.Pow(dn, 3))) * (dLat - NGLAT); // Value for for m1
            Double dM2 = (3 * dn + 3 * dn * dn + 2.625 * (Math.Pow(dn, 3))) * Math.Sin(dLat - NGLAT) * Math.Cos(dLat + NGLAT); //Value for m2

            Double dM3 = (1.875 * dn * dn + 1.875 * (Math.Pow(dn, 3))) * Math.Sin(2 * (dLat - NGLAT)) * Math.Cos(2 * (dLat + NGLAT)); //Value for m3
            Double dM4 = (1.4583333333333333) * (Math.Pow(dn, 3)) * Math.Sin(3 * (dLat - NGLAT)) * Math.Cos(3 * (dLat + NGLAT)); //Value for m4

            Double dM = dEsq * NGSF * (dM1 - dM2 + dM3 - dM4); // Meridional Arc M


	        //Repeat while |dN_Zero - (NGN + dM)| >= 0.001
	        while (Math.Abs(dN_Zero - NGN - dM) >= 0.001)
	        {
		        // Each pass adds the remaining northing error divided by a·F0 to the latitude and
		        // recomputes M. The loop has no pass limit and ends once N0 + M is within 0.001 of
		        // the unshifted northing.
		        dLat = (((dN_Zero - NGN - dM) / (NGSM * NGSF))) + dLat;

                dM1 = (1 + dn + 1.25 * (Math.Pow(dn, 2)) + 1.25 * (Math.Pow(dn, 3))) * (dLat - NGLAT); // Value for for m1
                dM2 = (3 * dn + 3 * dn * dn + 2.625 * (Math.Pow(dn, 3))) * Math.Sin(dLat - NGLAT) * Math.Cos(dLat + NGLAT); //Value for m2

                dM3 = (1.875 * dn * dn + 1.875 * (Math.Pow(dn, 3))) * Math.Sin(2 * (dLat - NGLAT)) * Math.Cos(2 * (dLat + NGLAT)); //Value for m3
                dM4 = (1.4583333333333333) * (Math.Pow(dn, 3)) * Math.Sin(3 * (dLat - NGLAT)) * Math.Cos(3 * (dLat + NGLAT)); //Value for m4

                dM = dEsq * NGSF * (dM1 - dM2 + dM3 - dM4); // Meridional Arc M
	        }

            // Radii and series coefficients are evaluated at the footpoint latitude found above,
            // where the easting offset is taken as zero.
            dNu = NGSM * NGSF * Math.Pow((1 - NGECC * Math.Pow(Math.Sin(dLat), 2)), -0.5);
            drho = NGSM * NGSF * (1 - NGECC) * Math.Pow((1 - NGECC * Math.Pow(Math.Sin(dLat), 2)), -1.5);
            dEta2 = (dNu / drho) - 1;

	        // P, Q and Xy correct latitude for the second, fourth and sixth powers of the easting
	        // offset. Xv, Xw, Xx and Ee give longitude for the first, third, fifth and seventh
	        // powers.
	        dP = Math.Tan( dLat ) / ( 2 * drho * dNu);

	        dQ = Math.Tan( dLat ) / ( 24 * ( drho * Math.Pow(dNu, 3) ) ) * ( 5 + 3 * Math.Pow( Math.Tan(dLat), 2 ) + dEta2 - 9 * Math.Pow( Math.Tan( dLat ), 2 ) * dEta2 ) ;

	        dXy = Math.Tan( dLat ) / ( 720 * ( drho * Math.Pow(dNu, 5)) ) * (61 + 90 * Math.Pow( ( Math.Tan(dLat) ), 2) + 45 * Math.Pow( ( Math.Tan(dLat) ), 4) );

	        dXv = 1 / Math.Cos( dLat ) / dNu ;

	        dXw = 1 / Math.Cos( dLat ) / ( 6 * Math.Pow(dNu, 3) ) * ( dNu / drho + 2 * Math.Pow( ( Math.Tan(dLat) ), 2) );

	        dXx = 1 / Math.Cos( dLat ) / (120 * Math.Pow(dNu, 5)) * ( 5 + 28 * Math.Pow( (Math.Tan(dLat)) ,2) + 24 * Math.Pow( (Math.Tan(dLat)), 4) );

	        dEe = 1 / Math.Cos( dLat ) / ( 5040 * Math.Pow(dNu, 7)) * ( 61 + 662 * Math.Pow( (Math.Tan(dLat)) , 2) + 1320 * Math.Pow( (Math.Tan(dLat)) , 4 ) + 720 * Math.Pow( (Math.Tan(dLat)) , 6));


            //Lat Final
            dLat = dLat - dP * Math.Pow(( dE_Zero - NGE), 2) + dQ * Math.Pow((dE_Zero - NGE), 4) - dXy * Math.Pow((dE_Zero - NGE), 6);


            //Lng Final
            dLng = NGLNG + dXv * ( dE_Zero - NGE) - dXw * Math.Pow( (dE_Zero - NGE) , 3) + dXx * Math.Pow( ( dE_Zero - NGE) , 5) - dEe * Math.Pow( (dE_Zero - NGE), 7);


            //Convert lat and lng from radians to degrees
            dLat = dLat * 180 / Math.PI;
            dLng = dLng * 180 / Math.PI;

            // Altitude passes through unless OSTN15 is active. In that case the height shift is
            // added back, undoing the subtraction in LatLngToOSTN02.
            dAlt = dZ;

            if (_bOSTN15)
            {
                dAlt = dAlt + dShiftZ;
            }

            return true;
        }


        //Function to convert Latitude and Longitude to Eastings and Northings using  
        //a Transverse Mercator Projection
        private bool LatLngToTM(double dLat, double dLng, out double dE, out double dN)
        {
            // Same Transverse Mercator series as the first stage of LatLngToOSTN02, with no grid
            // file and no altitude. Here dM1..dM4 hold the northing coefficients and dM1_f..dM4_f
            // the arc terms. Always returns true.
            Double dM1; Double dM2; Double dM3; Double dM4; //; Northing terms
            Double dX; //; Easting
            Double dLatR; //Lat as radians;
            Double dLngR;

            //Step1 convert lat and long to radians
            dLatR = dLat * Math.PI / 180;
            dLngR = dLng * Math.PI / 180;

            //Step2 Calculate E and N of input coordinate
            //a is the Semi Major Axis,  and b the semi-Minor axis
            //e this first eccentricity 

            Double dB_SemiMinor = Math.Sqrt(Math.Pow(NGSM, 2) - Math.Pow(NGSM, 2) * NGECC);
            Double dn = (NGSM - dB_SemiMinor) / (NGSM + dB_SemiMinor);

            Double dNu = (NGSM * NGSF * Math.Pow((1 - NGECC * Math.Pow((Math.Sin(dLatR)), 2)), -0.5));
            // Radius of curvature in the prime vertical plane * Fo

            Double drho = NGSM * NGSF * (1 - NGECC) * Math.Pow((1 - NGECC * Math.Pow(Math.Sin(dLatR), 2)), -1.5);
            // Radius of curvature in the meridian plane * Fo

            Double dEta2 = (dNu / drho) - 1;

            Double dM1_f = (1 + dn + 1.25 * (Math.Pow(dn, 2)) + 1.25 * (Math.Pow(dn, 3))) * (dLatR - NGLAT); // Value for for m1
            Double dM2_f = (3 * dn + 3 * dn * dn + 2.625 * (Math.Pow(dn, 3))) * Math.Sin(dLatR - NGLAT) * Math.Cos(dLatR + NGLAT); //Value for m2

            Double dM3_f = (1.875 * dn * dn + 1.875 * (Math.Pow(dn, 3))) * Math.Sin(2 * (dLatR - NGLAT)) * Math.Cos(2 * (dLatR + NGLAT)); //Value for m3
            Double dM4_f = (1.4583333333333333) * (Math.Pow(dn, 3)) * Math.Sin(3 * (dLatR - NGLAT)) * Math.Cos(3 * (dLatR + NGLAT)); //Value for m4

            Double dM_f = dB_SemiMinor * NGSF * (dM1_f - dM2_f + dM3_f - dM4_f); // Meridonal Arc M



            // The power-0 northing coefficient is M + NGN; the even-power terms are added to it at
            // dN.
            dM1 = dM_f + NGN; //; First term of N equation
            dM2 = ((0.5) * dNu * (Math.Sin(dLatR) * Math.Cos(dLatR))); // Further terms 
            dM3 = ((0.041666666666666664) * dNu * (Math.Sin(dLatR)) * (Math.Pow(Math.Cos(dLatR), 3)) * (5 - (Math.Pow(Math.Tan(dLatR), 2)) + 9 * dEta2));
            dM4 = (dNu / 720) * (Math.Sin(dLatR)) * (Math.Pow(Math.Cos(dLatR), 5)) * (61 - 58 * (Math.Pow(Math.Tan(dLatR), 2)) + (Math.Pow(Math.Tan(dLatR), 4)));

            //Calculate E terms
            Double dE1 = dNu * Math.Cos(dLatR); //; First term of E equation
            Double dE2 = (dNu / 6) * (Math.Pow(Math.Cos(dLatR), 3)) * (((dNu) / (drho)) - (Math.Pow(Math.Tan(dLatR), 2))); // Further terms
            Double dE3 = ((dNu / 120) * (Math.Pow(Math.Cos(dLatR), 5)) * (5 - 18 * (Math.Pow(Math.Tan(dLatR), 2)) + (Math.Pow(Math.Tan(dLatR), 4)) + 14 * dEta2 - 58 * (Math.Pow(Math.Tan(dLatR), 2)) * dEta2));

            Double dLngDiff = dLngR - NGLNG;

            //Calculate Eastings (E) and Northings (N)
            dX = NGE + dE1 * dLngDiff + dE2 * Math.Pow(dLngDiff, 3) + dE3 * Math.Pow(dLngDiff, 5); //Calculate Value of X

            dN = dM1 + dM2 * Math.Pow(dLngDiff, 2) + dM3 * Math.Pow(dLngDiff, 4) + dM4 * Math.Pow(dLngDiff, 6); //Calculate Y

            dE = dX;

            return true;
        }

        //Function to convert Transverse Mercator Eastings and Northings 
        //to Latitude and Longitide 
        private bool TMToLatLng(double dE, double dN, out double dLat, out double dLng)
        {
            //Calculate Latitude and Longitude
            //Calculate PHI iteratively, starting at NGLAT
            Double du;
            // Inverse of LatLngToTM. It finds the footpoint latitude by iterating on the meridian
            // arc through calcM, then applies the inverse series to the easting offset from NGE.
            // Always returns true. Any system-2 offsets must already be removed, which
            // ENZToLatLngAlt does before calling.
            Double dv;
            Double dEta2;
            Double dPHI_P;
            Double dEsq2;
            Double dYM;
            Double dX;
            Double dM;
            Double dNu;
            Double drho;
            Double dET;

            Double dET_D;
            Double dET_NU;
            Double dET_C;
            Double dET_N;

            Double dDiffE;
            Double dDiffN;

            // Subtracting zero leaves both inputs unchanged. The false origin is removed later
            // through (dX − NGE), and NGN inside the iteration.
            dDiffE = dE - 0; //This is false origin 
            dDiffN = dN - 0; //False Origin


            dX = dDiffE; //Zero Diff

            dYM = dDiffN; //Zero False Origin 


            //NGSM = a, SemiMajor
            //Calc Semi Minor Axis
	        dET = Math.Sqrt( Math.Pow(NGSM, 2) - Math.Pow(NGSM, 2) * NGECC );


	        // dEsq2 is n = (a − b)/(a + b), with b held in dET. calcM expects this n.
	        dEsq2 = ( NGSM - dET ) / ( NGSM + dET );

	
	        //First Guess for Lat
	        dLat = ((dYM - NGN) / (NGSM * NGSF)) + NGLAT;

	        // The first guess is in radians; calcM gives the arc for it.
	        dM = calcM(dEsq2, dLat); // Meridional Arc M


	        //Repeat While |Tmp| >= 0.001 TMP = N - N0 - M to calc M
	        while (Math.Abs(dYM - NGN - dM) >= 0.001)
	        {
                // Same refinement as OSTN02ToLatLngAlt: latitude is nudged by the remaining
                // northing error over a·F0 until the residual falls below 0.001.
                dLat = ((dYM - NGN - dM) / (NGSM * NGSF)) + dLat;

                dM = calcM(dEsq2, dLat); // Meridional Arc M
	        }

            dNu = NGSM * NGSF * Math.Pow((1 - NGECC * Math.Pow(Math.Sin(dLat), 2)), -0.5);
            drho = NGSM * NGSF * (1 - NGECC) * Math.Pow((1 - NGECC * Math.Pow(Math.Sin(dLat), 2)), -1.5);
            dEta2 = (dNu / drho) - 1;
	
	        du = Math.Tan(dLat) / (2 * drho * dNu);
            dv = Math.Tan(dLat) / ( 24 * drho * Math.Pow(dNu, 3)) * (5 + 3 * Math.Pow((Math.Tan(dLat)), 2) + dEta2 - 9 * Math.Pow(((Math.Tan(dLat))), 2) * dEta2) ;

	        dPHI_P =Math.Tan(dLat) / (720 * drho * Math.Pow(dNu, 5)) * (61 + 90 * Math.Pow( ( Math.Tan(dLat) ), 2) + 45 * Math.Pow( ( Math.Tan(dLat) ), 4) );

	        dET_D = 1 / Math.Cos(dLat) / dNu;

	        dET_NU = 1 / Math.Cos(dLat) / ( 6 * Math.Pow(dNu, 3) ) * ( dNu / drho + 2 * Math.Pow( ( Math.Tan(dLat) ), 2));

	        dET_C = 1 / Math.Cos(dLat) / (120 * Math.Pow(dNu, 5)) * (5 + 28 * Math.Pow( ( Math.Tan(dLat) ), 2) + 24 * Math.Pow( (Math.Tan(dLat)), 4) );

	        dET_N = 1 / Math.Cos(dLat) / ( 5040 * Math.Pow(dNu, 7)) * ( 61 + 662 * Math.Pow( (Math.Tan(dLat)), 2) + 1320 * Math.Pow( (Math.Tan(dLat)) , 4 ) + 720 * Math.Pow( (Math.Tan(dLat)) , 6));

	        // The latitude correction uses only even powers of the easting offset and longitude
	        // only odd powers. A point with dX = NGE therefore returns the footpoint latitude and
	        // NGLNG.
	        dLat = dLat - du * Math.Pow((dX - NGE), 2) + dv * Math.Pow((dX - NGE), 4) - dPHI_P * Math.Pow((dX - NGE) , 6) ;

	        dLng = NGLNG + dET_D * (dX - NGE) - dET_NU * Math.Pow((dX - NGE) , 3) + dET_C * Math.Pow((dX - NGE) , 5)
	             - dET_N * Math.Pow((dX - NGE), 7);


	        //Lat, Lng Convert to Degrees
	        dLat = dLat * 180 / Math.PI;
	        dLng = dLng * 180 / Math.PI;

            return true;
                                    
        }

        public bool LatLngAltToENZ(double dLat, double dLng, double dAlt, 
                                    out double dE, out double dN, out double dZ)
        {
            // Outputs start at zero and the altitude passes through. An unset or unknown system
            // therefore returns false with dE = dN = 0 and dZ = dAlt.
            dE = 0.0;
            dN = 0.0;

            bool bSuccess = false;

            dZ = dAlt;

            // Only system 1 changes the height; the other systems leave dZ as dAlt.
            if (_iSystem == 1)
            {
                bSuccess = LatLngToOSTN02(dLat, dLng, dAlt, out dE, out dN, out dZ);
            }
            else if (_iSystem == 2)
            {
                bSuccess = LatLngToTM(dLat, dLng, out dE, out dN);
                // System 2 adds fixed metre offsets after projecting. ENZToLatLngAlt removes the
                // same values before inverting, so the two places must change together.
                dE = dE + 49.209;
                dN = dN - 23.481;
            }
            else if (_iSystem == 3)
            {
                bSuccess = LatLngToTM(dLat, dLng, out dE, out dN);
            }
            else if (_iSystem == 4)
            {
                // System 4 scales degrees linearly. Longitude −1.5 gives easting −150000, and
                // latitude 52.25 gives northing 5225000.
                dE = dLng * 100000;
                dN = dLat * 100000;
                bSuccess = true;

            }
            else if (_iSystem == 5)
            {
                // LatLngToUTM picks the zone from the longitude, not from _sUTMZone, whereas the
                // inverse uses _sUTMZone.
                bSuccess = LatLngToUTM(dLat, dLng, out dE, out dN);
            }
            
            return bSuccess;
        }

        /// <summary>
        /// Returns the meridian arc from NGLAT to latr in metres, using the same series written
        /// inline in the other routines. n must be (a−b)/(a+b) for the current NGSM and NGECC,
        /// because b is recomputed here from those fields.
        /// </summary>
        private double calcM(double n, double latr)
        {
            //n, LatR

            Double dM1; Double dM2; Double dM3; Double dM4;
            Double dN;


            Double dB_SemiMinor = Math.Sqrt(Math.Pow(NGSM, 2) - Math.Pow(NGSM, 2) * NGECC);
            

            dM1 = (1 + n + 1.25 * (Math.Pow(n, 2)) + 1.25 * (Math.Pow(n, 3))) * (latr - NGLAT); // Value for for m1
            dM2 = (3 * n + 3 * n * n + 2.625 * (Math.Pow(n, 3))) * Math.Sin(latr - NGLAT) * Math.Cos(latr + NGLAT); //Value for m2

            dM3 = (1.875 * n * n + 1.875 * (Math.Pow(n, 3))) * Math.Sin(2 * (latr - NGLAT)) * Math.Cos(2 * (latr + NGLAT)); //Value for m3
            dM4 = (1.4583333333333333) * (Math.Pow(n, 3)) * Math.Sin(3 * (latr - NGLAT)) * Math.Cos(3 * (latr + NGLAT)); //Value for m4

            dN = dB_SemiMinor * NGSF * (dM1 - dM2 + dM3 - dM4); // Meridonal Arc M

            return dN;
        }

        //Convert Eastings Northings To Latitude, Longitude
        public bool ENZToLatLngAlt(double dE, double dN, double dZ,
                                     out double dLat, out double dLng, out double dAlt)
        {
            // Mirrors LatLngAltToENZ: an unset or unknown system gives zeroed outputs, with the
            // height passed through.
            dLat = 0.0;
            dLng = 0.0;
            dAlt = dZ;

            bool bSuccess = false;

            if (_iSystem == 1)
            {
                bSuccess = OSTN02ToLatLngAlt(dE, dN, dZ, out dLat, out dLng, out dAlt);
            }
            else if (_iSystem == 2)
            {
                // Removes the system-2 offsets added by LatLngAltToENZ before inverting. dE and dN
                // are value parameters, so the caller's values are unchanged.
                dE = (dE - 49.209);
                dN = (dN + 23.481);

                bSuccess = TMToLatLng(dE, dN, out dLat, out dLng);
            }
            else if (_iSystem == 3)
            {
                bSuccess = TMToLatLng(dE, dN, out dLat, out dLng);
            }
            else if (_iSystem == 4)
            {
                // Divides by the same 100000 used going forward.
                dLng = dE / 100000;
                dLat = dN / 100000;
                bSuccess = true;
            }
            else if (_iSystem == 5)
            {
                // Uses the stored zone string. A zone ending in anything other than n or N makes
                // this return false, with zero latitude and longitude.
                bSuccess = UTMToLatLng(dE, dN, _sUTMZone, out dLat, out dLng);
            }
            

            return bSuccess;

        }


        //UTM Conversions
        
        // Convert Latitude, Longitude To Eastings, Northings
        private bool LatLngToUTM(double dLat, double dLng, 
                                 out double dE, out double dN)
        {
            // UTM forward series around a central meridian chosen from the longitude, with NGSF as
            // scale, NGSM as a and NGECC as e². It adds a 500000 false easting, plus a 10000000
            // false northing for southern latitudes. Always returns true.
            Double dLatR = dLat * Math.PI / 180.0;
            Double dLngR = dLng * Math.PI / 180.0;

            //Central meridian of the zone for the longitude
            Double dLngOrigin;
            // Central meridian rule. Longitudes in (−6, 0] map to −3 and (0, 6) to 3. Elsewhere it
            // is the truncated zone count times 6, plus 3 toward the sign: 10 gives 9, −10 gives
            // −9, and exactly 6 gives 9. The divisor is never zero in that branch, because |dLng|
            // ≥ 6 makes the truncated count non-zero.
            if (dLng > -6.0 && dLng <= 0.0)
                dLngOrigin = -3.0;
            else if (dLng < 6.0 && dLng > 0.0)
                dLngOrigin = 3.0;
            else
                dLngOrigin = (int)(dLng / 6.0) * 6 + 3 * (int)(dLng / 6.0) / Math.Abs((int)(dLng / 6.0));

            Double dLngOriginR = dLngOrigin * Math.PI / 180.0;

            // dEsq is e², and dEsqP is the second eccentricity squared, e²/(1−e²).
            Double dEsq = NGECC; //Eccentricity squared
            Double dEsqP = dEsq / (1.0 - dEsq);


            // dn here is the prime-vertical radius a/sqrt(1 − e² sin²φ), not the (a−b)/(a+b) ratio
            // used in the grid routines.
            Double dn = NGSM / Math.Sqrt(1 - dEsq * Math.Sin(dLatR) * Math.Sin(dLatR));


            Double dT1 = Math.Tan(dLatR) * Math.Tan(dLatR);

            Double dC1 = dEsqP * Math.Cos(dLatR) * Math.Cos(dLatR);
            // A is the longitude offset from the central meridian scaled by cos φ. T = tan²φ and C
            // = e'² cos²φ feed the higher-order terms.
            Double dA1 = Math.Cos(dLatR) * (dLngR - dLngOriginR);

            // Meridian arc measured from the equator as a series in e², unlike the NGLAT-based arc
            // of the grid routines.
            Double dM1 = NGSM * ((1 - dEsq / 4 - 3 * dEsq * dEsq / 64 - 5 * dEsq * dEsq * dEsq / 256) * dLatR
                - (3 * dEsq / 8 + 3 * dEsq * dEsq / 32 + 45 * dEsq * dEsq * dEsq / 1024) * Math.Sin(2 * dLatR)
                + (15 * dEsq * dEsq / 256 + 45 * dEsq * dEsq * dEsq / 1024) * Math.Sin(4 * dLatR)
                - (35 * dEsq * dEsq * dEsq / 3072) * Math.Sin(6 * dLatR));




            dE = NGSF * dn * (dA1 + (1 - dT1 + dC1) * dA1 * dA1 * dA1 / 6 +
            (5 - 18 * dT1 + dT1 * dT1 + 72 * dC1 - 58 * dEsqP) * dA1 * dA1 * dA1 * dA1 * dA1 / 120)
              + 500000.0;

            dN = NGSF * (dM1 + dn * Math.Tan(dLatR) 
                        * (dA1 * dA1 / 2 + ((5 - dT1 + 9 * dC1 + 4 * dC1 * dC1) * dA1 * dA1 * dA1 * dA1 / 24) 
                        + ((61 - 58 * dT1 + dT1 * dT1 + 600 * dC1 - 330 * dEsqP) * dA1 * dA1 * dA1 * dA1 * dA1 * dA1 / 720)));

            // Southern latitudes get a 10000000 false northing; latitude exactly 0 counts as
            // northern.
            if (dLat < 0.0)
            {
                dN = dN + 10000000;
            }
            
            return true;

        }

         //Convert Eastings Northings to  Latitude, Longitude
        private bool UTMToLatLng(double utmX, double utmY, 
                                 string utmZone, 
                                 out double latitude, 
                                 out double longitude)
        {
            // Only northern zones are handled. The hemisphere comes from the zone string's last
            // letter, and a string not ending in n or N returns false with zeroed outputs before
            // the zone is parsed.
            bool isNorthHemisphere = utmZone.ToLower().EndsWith("n");

            if (!isNorthHemisphere)
            {
                longitude = 0.0;
                latitude = 0.0;
                
                return false;
            }

            // The zone number is everything before the last character, so "34N" gives 34.
            // int.Parse throws if that part is not an integer.
            var zone = int.Parse(utmZone.Remove(utmZone.Length - 1));
            var c_sa = 6378137.000000;
            var c_sb = 6356752.314245;
            // e2 is sqrt(c_sa² − c_sb²)/c_sb and c is c_sa²/c_sb. Both come from the fixed
            // constants here, not from the NG fields.
            var e2 = Math.Pow((Math.Pow(c_sa, 2) - Math.Pow(c_sb, 2)), 0.5) / c_sb;
            var e2cuadrada = Math.Pow(e2, 2);
            var c = Math.Pow(c_sa, 2) / c_sb;

            // The 500000 false easting is removed; y equals utmY here.
            var x = utmX - 500000.0;
            var y = isNorthHemisphere ? utmY : utmY - 10000000.0;

            // s is the zone's central meridian in degrees: zone 34 gives 34·6 − 183 = 21.
            var s = ((zone * 6.0) - 183.0);
            // lat starts as a footpoint estimate from the northing over a fixed radius times
            // 0.9996. The following terms correct it through bm, b, epsi and nab.
            var lat = y / (6366197.724 * 0.9996);                                          
            var v = c / Math.Pow(1 + (e2cuadrada * Math.Pow(Math.Cos(lat), 2.0)), 0.5) * 0.9996;
            var a = x / v;
            var a1 = Math.Sin(2.0 * lat);
            var a2 = a1 * Math.Pow((Math.Cos(lat)), 2.0);
            var j2 = lat + (a1 / 2.0);
            var j4 = ((3.0 * j2) + a2) / 4.0;
            var j6 = ((5.0 * j4) + a2 * Math.Pow(Math.Cos(lat), 2.0)) / 3.0;
            var alfa = (3.0 / 4.0) * e2cuadrada;
            var beta = (5.0 / 3.0) * Math.Pow(alfa, 2.0);
            var gama = (35.0 / 27.0) * Math.Pow(alfa, 3.0);
            var bm = 0.9996 * c * (lat - alfa * j2 + beta * j4 - gama * j6);
            var b = (y - bm) / v;
            var epsi = ((e2cuadrada * Math.Pow(a, 2.0)) / 2.0) * Math.Pow((Math.Cos(lat)), 2.0);
            var eps = a * (1.0 - (epsi / 3.0));
            var nab = (b * (1.0 - epsi)) + lat;
            // senoheps is sinh(eps), written out with Math.Exp.
            var senoheps = (Math.Exp(eps) - Math.Exp(-eps)) / 2.0;
            var delt = Math.Atan(senoheps / ((Math.Cos(nab))));
            var tao = Math.Atan((Math.Cos(delt)) * (Math.Tan(nab)));
            
            // Longitude is delt in degrees added to the central meridian s. Latitude applies a
            // correction in (tao − lat) to the footpoint lat.
            longitude = ((delt * (180.0 / Math.PI)) + s);
            latitude = ((lat + (1 + e2cuadrada * Math.Pow((Math.Cos(lat)), 2.0) - 3.0/2.0 * e2cuadrada * Math.Sin(lat) * Math.Cos(lat) * (tao - lat)) * (tao - lat)) * (180.0 / Math.PI));
            return true;
        }



        public bool SetCoordSystem(int iSystem, string sCorrectionFile)
        {
            // Each branch overwrites the shared projection fields before setting _iSystem. For
            // system 1, a false return still leaves the new field values in place with _iSystem
            // unchanged. Values other than 1–5 return true and change nothing.
            if (iSystem == 1)
            {
                //National Grid False Origin
                NGSF = 0.9996012717; //Scale Factor
                NGLAT = 0.8552113335; //Latitude
                NGLNG = -0.03490658504; //Longitude
                NGE = 400000.000; //True Origin Easting
                NGN = -100000.000; //True Origin Northing
                NGSM = 6378137; //SemiMajor radius of Earth, metres
                NGECC = 0.0066943800355; //First Eccentricity squared


                // Replaces every "02" in the file name only, so grid/OSTN02_table.dat becomes
                // grid/OSTN15_table.dat. If that file exists, it takes priority over the given
                // one.
                string sOSTN15 = Path.Combine(Path.GetDirectoryName(sCorrectionFile), Path.GetFileName(sCorrectionFile).Replace("02", "15"));
                //determine which ostn file is available
                if (System.IO.File.Exists(sOSTN15))
                {
                    _sCorrectionFile = sOSTN15;
                    _bOSTN15 = true; //use OSTN15
                    _iSystem = 1;
                    return true;
                }
                else if (System.IO.File.Exists(sCorrectionFile))
                {
                    // Falling back to the given file leaves _bOSTN15 as it was before this call.
                    _sCorrectionFile = sCorrectionFile;
                    _iSystem = 1;
                    return true;
                }
                else
                    return false;                
            }
            else if (iSystem == 2)
            {
                // Systems 2 and 3 share the ellipsoid and origin angles and differ only in scale
                // and false origin. They need no file and return true.
                NGSF = 1.000035;
                NGE = 200000.000;
                NGN = 250000.000;
                NGLAT = 0.93375114981696632203432134744723; //53.5 North
                NGLNG = -0.13962634015954636615389526147909; //8 West            
                NGSM = 6378137; //SemiMajor radius of Earth, metres
                NGECC = 0.0066943800229034162449664297610438; //First Eccentricity squared
                _iSystem = 2;
            }
            else if (iSystem == 3)
            {
                NGSF = 0.999820;
                NGE = 600000.000;
                NGN = 750000.000;
                NGLAT = 0.93375114981696632203432134744723; //53.5 North
                NGLNG = -0.13962634015954636615389526147909; //8 West
                NGSM = 6378137; //SemiMajor radius of Earth, metres
                NGECC = 0.0066943800229034162449664297610438; //First Eccentricity squared
                _iSystem = 3;
            }
            else if (iSystem == 4)
            {
                // System 4 needs no projection fields, because the scaled-degree conversion
                // ignores them.
                _iSystem = 4;
            }
            else if (iSystem == 5)
            {
                _iSystem = 5;
                // LatLngToUTM reads only NGSF, NGSM and NGECC from these; the UTM routines do not
                // read the origin fields.
                NGSF = 0.9996; //Scale Factor
                NGLAT = 0.8552113335; //Latitude
                NGLNG = -0.03490658504; //Longitude
                NGE = 400000.000; //True Origin Easting
                NGN = -100000.000; //True Origin Northing
                NGSM = 6378137; //SemiMajor radius of Earth, metres
                NGECC = 0.0066943800355; //First Eccentricity squared
                // The zone string comes from the file name without its extension, so "Integrated
                // UTM 30N.txt" gives "30N". The file itself is not checked or opened.
                _sUTMZone = Path.GetFileNameWithoutExtension(sCorrectionFile).Replace("Integrated UTM ", "");

            }

            return true;
        }



        /// <summary>
        /// One corner of the interpolation cell: its record index and the three decoded shifts in
        /// metres, all zero until a record is read.
        /// </summary>
        private class sData
        {
            public double shE;
            public double shN;
            public double shZ;
            public long rec;
        }
    }
}
