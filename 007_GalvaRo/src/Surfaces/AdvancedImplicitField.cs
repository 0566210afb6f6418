using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using GalvaRo.Blocks;
using GarmeRen;

namespace GalvaRo.Surfaces;

public sealed class AdvancedImplicitField
{
    readonly AdvancedRbfFit general;
    readonly (ImplicitLocalEllipsoid Region,AdvancedRbfFit Fit,Point3D[] Axes)[] parts;
    public IReadOnlyList<ImplicitLocalEllipsoid> LocalEllipsoids=>parts.Select(p=>p.Region).ToArray();
    public double Residual{get;}
    public double RegularizationUsed{get;}
    public double GeneralRegularizationUsed{get;}
    public int ActiveManualControls{get;}
    internal static bool Manual(ImplicitControl c)=>!c.ScaleByContactDistance;
    public AdvancedImplicitField(IReadOnlyList<ImplicitControl> controls,LithologyModelParameters options,double regularization=1e-5,CancellationToken cancellation=default,IProgress<ImplicitModelProgress>? progress=null,IReadOnlyList<ImplicitLocalEllipsoid>? localEllipsoids=null)
    {
        if(controls.Count==0||!double.IsFinite(regularization)||regularization<1e-9||regularization>.1)throw new ArgumentException("InvalidImplicitControl");
        if(controls.Any(c=>!Enum.IsDefined(c.Kind)||!double.IsFinite(c.Position.X)||!double.IsFinite(c.Position.Y)||!double.IsFinite(c.Position.Z)||!double.IsFinite(c.Confidence)||c.Confidence<=0||c.Confidence>1))throw new ArgumentException("InvalidImplicitControl");
        var manual=controls.Where(c=>c.Kind==ImplicitControlKind.Contact).ToArray();
        var connectedGroups=manual.GroupBy(c=>c.Source).ToDictionary(g=>g.Key,g=>g.ToArray());
        var axes=options.Axes();var radii=options.Radii();var targets=new double[controls.Count];
        // Anisotropic distance: each offset component along an axis is divided by that axis
        // radius, so a radius-2 axis halves distances along it.
        double Distance(Point3D a,Point3D b){var dx=a.X-b.X;var dy=a.Y-b.Y;var dz=a.Z-b.Z;double value=0;for(var i=0;i<3;i++){var n=(dx*axes[i].X+dy*axes[i].Y+dz*axes[i].Z)/radii[i];value+=n*n;}return Math.Sqrt(value);}
        for(var i=0;i<controls.Count;i++)
        {
            cancellation.ThrowIfCancellationRequested();var c=controls[i];
            if(c.Kind==ImplicitControlKind.Contact)continue;
            var connected=Manual(c)?manual:(connectedGroups.GetValueOrDefault(c.Source)??[]);
            // Closest is capped at 1, and a control with no connected contacts also gets 1.
            var closest=connected.Length==0?1:Math.Min(1,connected.Min(p=>Distance(c.Position,p.Position)));
            // Kind's integer value sets the sign of the target; manual targets are a tenth of the
            // scaled distance, clamped to [1e-6, 0.005], e.g. closest 0.02 gives 0.002.
            targets[i]=(int)c.Kind*(Manual(c)?Math.Clamp(closest*.1,1e-6,.005):Math.Max(closest,1e-8));
        }
        (AdvancedRbfFit Fit,double Regularization,int Active) Solve(LithologyModelParameters metric,int part,int count)
        {
            var value=regularization;
            while(true)
            {
                cancellation.ThrowIfCancellationRequested();
                // Contacts and non-manual controls are always fitted; manual inside/outside
                // controls join only when they are violated.
                var ordinary=Enumerable.Range(0,controls.Count).Where(i=>!Manual(controls[i])||controls[i].Kind==ImplicitControlKind.Contact).ToArray();
                var adaptive=Enumerable.Range(0,controls.Count).Where(i=>Manual(controls[i])&&controls[i].Kind!=ImplicitControlKind.Contact).ToArray();
                // The removal budget grows with the adaptive count (8 per control plus 8, at least
                // 32) so the active-set loop always ends.
                var active=new List<int>();var safeWeights=new Dictionary<int,double>();AdvancedRbfFit? fit=null;var removedLimit=Math.Max(32,8*adaptive.Length+8);
                for(var removed=0;removed<removedLimit;removed++)
                {
                    cancellation.ThrowIfCancellationRequested();
                    var indices=ordinary.Concat(active).ToArray();if(indices.Length==0)throw new ArgumentException("InvalidImplicitControl");
                    var fitted=indices.Select(i=>controls[i]).ToArray();var manualFlags=indices.Select(i=>Manual(controls[i])).ToArray();
                    var reporter=progress==null?null:new InlineImplicitProgress<ImplicitModelProgress>(p=>progress.Report(p with{Percent=(part*100+p.Percent)/count}));
                    fit=new AdvancedRbfFit(fitted,metric,value,cancellation,reporter,indices.Select(i=>targets[i]).ToArray(),manualFlags);
                    var worstIndex=-1;var worstFactor=1.0;
                    for(var slot=0;slot<active.Count;slot++)
                    {
                        // A sign-adjusted weight below -1e-8 means the constraint pulls the wrong
                        // way and is a candidate for removal.
                        var current=fit.Weight(ordinary.Length+slot)*(int)controls[active[slot]].Kind;if(current>=-1e-8)continue;
                        // Factor is the fraction of the step from the last safe weights to the
                        // current ones at which this weight reaches zero; the smallest factor is
                        // the first to cross.
                        var safe=safeWeights.GetValueOrDefault(active[slot]);var factor=safe/(safe-current);
                        if(factor<worstFactor){worstFactor=factor;worstIndex=slot;}
                    }
                    if(worstIndex>=0)
                    {
                        for(var slot=0;slot<active.Count;slot++)
                        {
                            var index=active[slot];var oldSafe=safeWeights.GetValueOrDefault(index);var current=fit.Weight(ordinary.Length+slot)*(int)controls[index].Kind;
                            // All active weights are moved back along the step to the point where
                            // the worst one hits zero, clamped at zero, before that control is
                            // dropped.
                            safeWeights[index]=Math.Max(0,oldSafe+worstFactor*(current-oldSafe));
                        }
                        safeWeights.Remove(active[worstIndex]);active.RemoveAt(worstIndex);continue;
                    }
                    for(var slot=0;slot<active.Count;slot++)safeWeights[active[slot]]=Math.Max(0,fit.Weight(ordinary.Length+slot)*(int)controls[active[slot]].Kind);
                    var violationIndex=-1;var worstViolation=-1e-9;
                    foreach(var index in adaptive)
                    {
                        if(active.Contains(index))continue;
                        var violation=(fit.Evaluate(controls[index].Position)-targets[index])*(int)controls[index].Kind;
                        if(violation<worstViolation){worstViolation=violation;violationIndex=index;}
                    }
                    // The most violated adaptive control is added with a zero safe weight and the
                    // fit is redone.
                    if(violationIndex>=0){active.Add(violationIndex);safeWeights[violationIndex]=0;continue;}
                    // Full-confidence non-manual controls must land on their kind's side; if not,
                    // regularization is cut tenfold, and at the 1e-9 floor it is a data conflict.
                    if(controls.Where(c=>c.Confidence>=1&&!Manual(c)&&c.Kind!=ImplicitControlKind.Contact).Any(c=>fit.Evaluate(c.Position)*(int)c.Kind<=0))
                    {if(value>1e-9)break;throw new ArgumentException("ImplicitLinkDataConflict");}
                    return (fit,value,active.Count);
                }
                if(value<=1e-9)throw new ArgumentException("ImplicitFitFailed");
                // Regularization steps down by ten each retry and never goes below 1e-9.
                value=Math.Max(1e-9,value*.1);
            }
        }
        var generalMetric=ImplicitLocalEllipsoids.General(options);var declared=new List<ImplicitLocalEllipsoid>();
        foreach(var item in localEllipsoids??[])
        {
            if(item.Definition==null||!item.Definition.IsValid)throw new ArgumentException("ImplicitInvalidEllipsoid");
            // Ellipsoids matching the general metric, or duplicating an earlier centre and metric,
            // are dropped; kept definitions are cloned.
            if(!ImplicitLocalEllipsoids.SameMetric(item.Definition,generalMetric)&&!declared.Any(p=>p.Definition.X==item.Definition.X&&p.Definition.Y==item.Definition.Y&&p.Definition.Z==item.Definition.Z&&ImplicitLocalEllipsoids.SameMetric(p.Definition,item.Definition)))declared.Add(item with{Definition=item.Definition.Clone()});
        }
        // Memory guard: each fit is budgeted 96 bytes per control, across the general fit and
        // every local one.
        if((long)(declared.Count+1)*controls.Count*96L>LithologyModelMemory.BudgetBytes())throw new ArgumentException("ImplicitTooDense");
        var first=Solve(options,0,declared.Count+1);general=first.Fit;GeneralRegularizationUsed=RegularizationUsed=first.Regularization;ActiveManualControls=first.Active;
        parts=new (ImplicitLocalEllipsoid,AdvancedRbfFit,Point3D[])[declared.Count];
        for(var index=0;index<declared.Count;index++)
        {
            var definition=declared[index].Definition;
            // Each local fit uses the ellipsoid's centre, radii and orientation as its metric,
            // with range set to the largest radius.
            var metric=new LithologyModelParameters{MinX=definition.X,MinY=definition.Y,MinZ=definition.Z,Range=Math.Max(definition.RadiusA,Math.Max(definition.RadiusB,definition.RadiusC)),Anisotropic=true,RatioA=definition.RadiusA,RatioB=definition.RadiusB,RatioC=definition.RadiusC,Azimuth=definition.Azimuth,Dip=definition.Dip,Roll=definition.Roll};
            var fit=Solve(metric,index+1,declared.Count+1);
            parts[index]=(declared[index],fit.Fit,definition.Axes());
            // RegularizationUsed reports the smallest value any fit needed.
            RegularizationUsed=Math.Min(RegularizationUsed,fit.Regularization);
        }
        var worst=0.0;
        for(var i=0;i<controls.Count;i++)
        {
            cancellation.ThrowIfCancellationRequested();var c=controls[i];var value=Evaluate(c.Position);
            if(c.Confidence>=1)
            {
                // Manual inside/contact controls only count shortfall below their target; other
                // controls count absolute misfit.
                var residual=Manual(c)&&c.Kind!=ImplicitControlKind.Contact?Math.Max(0,(targets[i]-value)*(int)c.Kind):Math.Abs(value-targets[i]);
                worst=Math.Max(worst,residual);
                if(c.Kind!=ImplicitControlKind.Contact&&value*(int)c.Kind<=0)throw new ArgumentException("ImplicitLinkDataConflict");
                if(Manual(c)&&residual>1e-6)throw new ArgumentException("ImplicitFitFailed");
            }
        }
        // The worst full-confidence residual above 0.2 fails the whole fit.
        Residual=worst;if(worst>.2)throw new ArgumentException("ImplicitFitFailed");
    }
    public double EvaluateAdaptive(Point3D p)=>Evaluate(p);
    public double Evaluate(Point3D p)
    {
        // The general fit has fixed weight 1, so outside every ellipsoid the value is the general
        // field alone.
        var value=general.EvaluateAdaptive(p);var sum=1.0;
        foreach(var item in parts)
        {
            var d=item.Region.Definition;var axes=item.Axes;var dx=p.X-d.X;var dy=p.Y-d.Y;var dz=p.Z-d.Z;
            var a=(dx*axes[0].X+dy*axes[0].Y+dz*axes[0].Z)/d.RadiusA;
            var b=(dx*axes[1].X+dy*axes[1].Y+dz*axes[1].Z)/d.RadiusB;
            var c=(dx*axes[2].X+dy*axes[2].Y+dz*axes[2].Z)/d.RadiusC;
            var weight=LocalEllipsoidField.InfluenceWeight(Math.Sqrt(a*a+b*b+c*c));
            if(weight<=0)continue;
            value+=weight*item.Fit.EvaluateAdaptive(p);sum+=weight;
        }
        // Weighted average: with one local weight w, value = (g + w·l)/(1 + w).
        return value/sum;
    }
}
