using System;
using System.Xml.Serialization;

namespace com.PrineRex.Utilities
{
    /// <summary>
    /// Enumerations for different devices/brands of hardware for GarreLio. Adding another brand
    /// here permits a differentiation of the hardware by brand or device.
    /// </summary>
    public enum Brand
    {
        /// <summary>
        /// The numeric values are explicit so that persisted or serialized brand values keep their
        /// meaning if members are reordered.
        /// </summary>
        Socket = 0, //AdvancedSense HumiditemONE
        PrineRex = 1, //AdvancedSense PRO
        Other = 2 // Generic Hardware
    }

    [Serializable()]
    public class ExperimentNames
    {
        public ExperimentNames() { }

        /// <summary>
        /// Maps an experiment type to the name used for it; any type not listed, including Form and
        /// None, falls to the default and yields "None".
        /// </summary>
        public static string GetName(ExperimentTypes et)
        {
            string name = "None";
            switch (et)
            {
                case (ExperimentTypes.DuctCal):
                    name = "DuctCal";
                    break;
                case (ExperimentTypes.HoodCal):
                    name = "HoodCal";
                    break;
                // All three ventilation methods share the single name "VentCal", so the returned
                // name cannot tell them apart.
                case (ExperimentTypes.VentCalTracerDecay):
                case (ExperimentTypes.VentCalEquilibrium):
                case (ExperimentTypes.VentCalAirRatio):
                    name = "VentCal";
                    break;
                default:

                    break;
            }
            return name;
        }
    }

    /// <summary>
    /// Advanced Sense Platform LAP=Laptop1 (PC based derived devices), WinMobile=WinCE5.0 (current) ,WolfPackI=WinCE4.2 (former OS version),
    ///  
    /// Platform (LAP | WinMobile |WolfPackI | AdvancedSense_STND | Unknown| AdvancedSense_PRO | AdvancedSense_BE | WolfPackII ) 
    /// </summary>
    public enum Platform { LAP, WinMobile, WolfPackI, AdvancedSense_STND, Unknown, AdvancedSense_PRO,
                        /// <summary>
                        /// Members carry implicit values from 0 upward in declaration order, so
                        /// inserting a member before another renumbers every member after it.
                        /// </summary>
                        AdvancedSense_BE, WolfPackII }; //Laptop, Pocket PC, WindCE, X

    /// <summary>
    /// Experiment types are the possible logging states that can be applied on the logger.
    /// Each one implies an initiation sequence, beginning readings, and terminating readings,
    /// mathematical procedures, and data formatting. For example, Duct Calibration has its 
    /// own set of prompts and rules, algorithmic procedures After the Most Open Readings and after the 
    /// Most Closed Readings as well as after statistics is logged.
    /// 
    /// </summary>
    public enum ExperimentTypes
    {
        /// <summary>
        /// Values are implicit, so VentCalTracerDecay is 0 and a default-initialized field means
        /// tracer decay, not None; new members should go after None to keep existing numbers.
        /// </summary>
        VentCalTracerDecay, VentCalEquilibrium, VentCalAirRatio, DuctCal, HoodCal, Form,
        None
    }
}
