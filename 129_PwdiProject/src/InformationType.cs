/*
 * Information kinds numbered 0 to 9 in declaration order, so inserting a member renumbers every
 * later one.
 */
using System.ComponentModel.DataAnnotations;

namespace PwdiProject
{
    public enum InformationType
    {
        Undefined,
        Drawing,
        Model3D,
        Model2D,
        ModelRender,
        Visualisation,
        ScheduleOrTable,
        Specification,
        BillOfQuantity,
        StructurelCalculation,
    }
}
