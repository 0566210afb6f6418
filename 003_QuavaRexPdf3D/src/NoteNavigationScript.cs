/*
 * Produces the JavaScript that a 3D PDF viewer runs to keep camera-facing label parts turned
 * toward the viewer. Create picks the parts flagged FaceCamera, serializes their node names,
 * anchor points and pixel scale to JSON, and embeds that JSON in a script template. The script
 * undoes each label's fixed starting orientation with a precomputed inverse matrix. On each render
 * event it then applies a matrix built from the current camera axes. The names must match the IDTF
 * node names written for the same parts, or the script cannot find the label nodes.
 */
using System.Text.Json;

namespace QuavaRex.Pdf3D;

/// <summary>
/// Builds the viewer script that registers a render event handler. The
/// handler runs for every render event, so label meshes turn with the
/// viewer's current camera and keep their configured screen size.
/// </summary>
public static class NoteNavigationScript
{
    /// <summary>
    /// Returns a script that always selects the Spin tool first, ignoring any error, and adds the
    /// label handler only when some part faces the camera.
    /// </summary>
    public static string Create(ExportScene scene)
    {
        // The index is taken before filtering, so NodeName receives the same part index that
        // IdtfWriter.Write uses and getByName in the script finds the node; a part at index 4
        // named "Note" becomes "Note [4]". The first position is the anchor, so every FaceCamera
        // part needs at least one position.
        var notes = scene.Parts
            .Select((part, index) => new {
                part,
                index
            })
            .Where(item => item.part.FaceCamera)
            .Select(item => new {
                name = IdtfWriter.NodeName(item.part, item.index),
                anchor = new[] {
                    item.part.Positions[0].X,
                    item.part.Positions[0].Y,
                    item.part.Positions[0].Z
                },
                unit = item.part.TextWorldUnitsPerPixel,
            }).ToArray();
        // With no labels there is nothing to track, so no render handler is registered.
        if (notes.Length == 0)
        {
            return """
try { runtime.setCurrentTool("Spin"); } catch (e) {}
""";
        }
        // The anonymous-type property names become the JSON keys name, anchor and unit that the
        // script reads from specs.
        string json = JsonSerializer.Serialize(notes);
        // The $$ raw string interpolates only double braces, so {{json}} inserts the array while
        // single braces stay JavaScript. The handler does nothing when every signature component
        // differs by at most 1e-10 from the last frame and no mesh was newly found. Scale stays 1
        // when unit is not positive, the canvas size is unknown, or the projection throws.
        return $$"""
try { runtime.setCurrentTool("Spin"); } catch (e) {}
var recminLabelHandler = (function () {
var specs={{json}};
var notes=[], last=null;
for (var i=0;i<specs.length;i++) {
    notes.push({mesh:null, name:specs[i].name, anchor:specs[i].anchor, unit:specs[i].unit, inverse:null});
}
function unit(v) {
    var length=Math.sqrt(v[0]*v[0]+v[1]*v[1]+v[2]*v[2]);
    if (length<1e-12) return null;
    return [v[0]/length,v[1]/length,v[2]/length];
}
function cross(a,b) { return [a[1]*b[2]-a[2]*b[1],a[2]*b[0]-a[0]*b[2],a[0]*b[1]-a[1]*b[0]]; }
var r2=1/Math.sqrt(2),r6=1/Math.sqrt(6),r3=1/Math.sqrt(3);
for(var i=0;i<notes.length;i++) {
    var a=notes[i].anchor, original=new Matrix4x4();
    original.set(r2,r2,0,0, -r6,r6,2*r6,0, r3,-r3,r3,0, a[0],a[1],a[2],1);
    notes[i].inverse=original.inverse;
}
var handler=new RenderEventHandler();
handler.onEvent=function(event) {
    // Resolve lazily: a reader may instantiate the script before the mesh arrives.
    var loaded=false;
    for(var i=0;i<notes.length;i++) if(!notes[i].mesh) {
        try { notes[i].mesh=scene.meshes.getByName(notes[i].name); } catch (e) {}
        if(!notes[i].mesh) {
            try { notes[i].mesh=scene.nodes.getByName(notes[i].name); } catch (e) {}
        }
        if(notes[i].mesh) loaded=true;
    }
    var camera=event.canvas.getCamera();
    // Navigation tools need not update the inherited node transform. Read
    // the camera's world-space view properties on every rendered frame.
    var r,u,n;
    if(camera.position && camera.targetPosition && camera.up) {
        var eye=camera.position,target=camera.targetPosition,up=camera.up;
        var forward=unit([target.x-eye.x,target.y-eye.y,target.z-eye.z]);
        if(!forward) return;
        r=unit(cross(forward,[up.x,up.y,up.z]));
        if(!r) return;
        u=cross(r,forward);
    } else {
        var right=camera.transform.transformDirection(new Vector3(1,0,0));
        var upward=camera.transform.transformDirection(new Vector3(0,1,0));
        r=unit([right.x,right.y,right.z]);u=unit([upward.x,upward.y,upward.z]);
    }
    if (!r || !u) return;
    n=unit(cross(r,u)); if (!n) return;
    u=cross(n,r);
    var signature=r.concat(u);
    if(camera.position) signature=signature.concat([camera.position.x,camera.position.y,camera.position.z]);
    signature=signature.concat([camera.fov||0,camera.viewPlaneSize||0,event.canvasPixelWidth||0,event.canvasPixelHeight||0]);
    if (last) {
        var changed=false;
        for(var k=0;k<signature.length;k++) if(Math.abs(signature[k]-last[k])>1e-10) changed=true;
        if (!changed && !loaded) return;
    }
    for(var i=0;i<notes.length;i++) {
        if(!notes[i].mesh) continue;
        // Map the anchored original frame into an anchored camera frame.
        var a=notes[i].anchor;
        var scale=1;
        // Measure the actual camera projection rather than guessing from
        // the model extent: text keeps its configured screen size on zoom.
        if(notes[i].unit>0 && event.canvasPixelWidth>0 && event.canvasPixelHeight>0) {
            try {
                var p=camera.getScreenFromPosition(new Vector3(a[0],a[1],a[2]),event.canvasPixelWidth,event.canvasPixelHeight);
                var q=camera.getScreenFromPosition(new Vector3(a[0]+r[0],a[1]+r[1],a[2]+r[2]),event.canvasPixelWidth,event.canvasPixelHeight);
                var pixels=Math.sqrt((q.x-p.x)*(q.x-p.x)+(q.y-p.y)*(q.y-p.y));
                if(pixels>1e-8 && isFinite(pixels)) scale=1/(pixels*notes[i].unit);
            } catch(e) {}
        }
        var matrix=new Matrix4x4();
        matrix.set(r[0]*scale,r[1]*scale,r[2]*scale,0, u[0]*scale,u[1]*scale,u[2]*scale,0,
            n[0]*scale,n[1]*scale,n[2]*scale,0, a[0],a[1],a[2],1);
        // Acrobat composes A.multiply(B) by applying A first, then B
        // (the opposite order to the column-vector matrices in .NET).
        notes[i].mesh.transform.set(notes[i].inverse.multiply(matrix));
    }
    last=signature;
    // Commit native node changes; changing the Matrix4x4 handle alone
    // can leave the renderer displaying the previous geometry.
    scene.update();
};
runtime.addEventHandler(handler);
return handler;
})();
""";
    }
}
