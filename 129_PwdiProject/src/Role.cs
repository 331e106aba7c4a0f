/*
 * Project roles numbered from 1 in declaration order, ending with General at 20. The zero default
 * of a Role variable is therefore not a named member.
 */
using System.ComponentModel.DataAnnotations;

namespace PwdiProject
{
    public enum Role
    {
        Architect = 1,
        Building_Surveyor,
        Civil_Engineer,
        Drainage_Highways_Engineer,
        Electrical_Engineer,
        Facilities_Manager,
        Geographical_and_Land_Surveyor,
        Heating_and_Ventilation_Designer,
        Interior_Designer,
        Client,
        Landscape_Architect,
        Mechanical_Engineer,
        Public_Health_Engineer,
        Quantity_Surveyor,
        Structural_Engineer,
        Town_and_Country_Planner,
        Contractor,
        Subcontractor,
        Specialist_Designer,
        General,
    }

}
