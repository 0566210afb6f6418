/*
 * Checks that one transform command moves a sample project's visible points, drillhole collars and
 * line segments, leaves a point in a hidden group where it was, and is undone as a single step.
 */
using GarmeRen;
using MelviLor;
using RMFreeForms;

namespace RecMin.Tests;

[Trait("Process", "009Dialogs")] // run in a test process of their own (see .ci/run)
public class VisibleEntityTransformTests
{
    [Fact]
    public void VisibleGroupsMoveThroughTheProjectsCommandAndHiddenOnesStay()
    {
        var p = QuavaRexSampleProject.Make();
        int hidden = p.Puntos.AddGroup("hidden");
        p.Puntos.AddPointToGroup(hidden, new PointEntity { Position = new Point3D(5, 5, 5) });
        p.Puntos.Groups[hidden].Visible = false;
        // The asserts below show a shift of (1000, 2000, 10): a point's X goes from 10 to 1010, a
        // collar's X from 30 to 1030, and a segment start at X 0 to 1000.
        var parameters = new EntityTransformParameters { OldX = 0, OldY = 0, OldZ = 0, NewX = 1000, NewY = 2000, NewZ = 10 };

        var command = new VisibleEntityTransform(p, parameters, null, "move");
        p.EjecutarComando(command);

        var moved = p.Puntos.Points.First(x => x.GroupIndex != hidden).Position;
        Assert.Equal((1010d, 2010d, 111d), (moved.X, moved.Y, moved.Z));
        Assert.Equal(5, p.Puntos.Points.Single(x => x.GroupIndex == hidden).Position.X);
        var hole = p.Sondeos.Sondeos[0];
        Assert.Equal((1030d, 2030d, 110d), (hole.X0, hole.Y0, hole.Z0));
        Assert.Equal(1000, p.Lineas.Segments[0].StartPoint.X);
        Assert.True(command.ItemCount > 0);

        Assert.True(p.Undo());
        Assert.Equal(10, p.Puntos.Points.First(x => x.GroupIndex != hidden).Position.X);
        Assert.Equal(30, p.Sondeos.Sondeos[0].X0);
    }
}
