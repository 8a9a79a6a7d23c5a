using System;

using SolriRo;

internal partial class Module
{
  internal static int RelateShapes(
    SE_FEATURESPEC prim_spec, 
    SgShapeRecord secondary, 
    int method, 
    ref uint resultmask, 
    int[ , ] sectdims, 
    int findall
    )
  {
    // Determine the relationship between prim_spec and secondary.
    
    uint mask = 0;
    int status;
    SgShapeRecord prim= prim_spec.feat;
    SgShapeRecord unknown= secondary;
    SE_FEATURESPEC unk_spec= new SE_FEATURESPEC();

    resultmask = 0;

    // For each one of the functional methods, reject early where the
    // bounding boxes already rule the relationship out.

    switch (method)
    {
      case 0:
      case 1:
        if ((prim.win.minx > unknown.win.maxx) ||
            (prim.win.miny > unknown.win.maxy) ||
            (prim.win.maxx < unknown.win.minx) ||
            (prim.win.maxy < unknown.win.miny))
        {
          return(-2000);
        }

        if (findall == 0)
        {
          return(0);
        }
        break;

      case 15:
        if (prim.win.minx != unknown.win.minx || 
            prim.win.miny != unknown.win.miny || 
            prim.win.maxx != unknown.win.maxx ||
            prim.win.maxy != unknown.win.maxy || 
            prim.entity != unknown.entity ||
            prim.numofpts != unknown.numofpts)
        {
          return(-2000);
        }
        break;

      case 9:
        if (prim.win.minx < unknown.win.minx || 
            prim.win.maxx > unknown.win.maxx || 
            prim.win.miny < unknown.win.miny ||
            prim.win.maxy > unknown.win.maxy)
        {
          return(-2000);
        }
        break;

      case 10:
        if (unknown.win.minx < prim.win.minx || 
            unknown.win.maxx > prim.win.maxx || 
            unknown.win.miny < prim.win.miny ||
            unknown.win.maxy > prim.win.maxy)
        {
          return(-2000);
        }
        break;

      case 11:
        // Are the rectangles touching? They must be overlapping?
        //
        if ((prim.win.minx <= unknown.win.minx) || 
            (prim.win.maxx >= unknown.win.maxx) ||
            (prim.win.miny <= unknown.win.miny) ||
            (prim.win.maxy >= unknown.win.maxy))
        {
          return(-2000);
        }
        break;

      case 12:
        // Are the rectangles touching? They must be overlapping?
        if ((unknown.win.minx <= prim.win.minx) || 
            (unknown.win.maxx >= prim.win.maxx) ||
            (unknown.win.miny <= prim.win.miny) ||
            (unknown.win.maxy >= prim.win.maxy))
        {
          return(-2000);
        }
        break;

      case 13:
        if ((unknown.entity & 8) == 0)
        {
          return (-2000);
        }

        unk_spec.feat = unknown;
        status = esri_accesspaths(unk_spec, null);
        if (status == -2018)
        {
          return(-2018);
        }
        else if (status != 0)
        {
          return(-2004);
        }

        status = esri_iscontainedin(ref prim.pt[0], unk_spec);
        resultmask = 32768;

        if(status != 0)
        {
          resultmask|= 128;
        }
        return((status == 0) ? -2000 : 0);
    }

    // Must calculate the length of the line that we are going to check now.
    // That way we can do some simple min/max tests and possibly return
    // without being forced to calculate the intersections because we
    // know they can not possibly exist.
    if (((prim.entity & 1) == 0) &&
        (esri_islengthcalculated(prim) == 0))
    {
      prim.len = esri_calcistance(prim);
      esri_setlengthflag(prim, 1);
    }

    if (((unknown.entity & 1) == 0) &&
        (esri_islengthcalculated(unknown) == 0))
    {
      unknown.len = esri_calcistance(unknown);
      esri_setlengthflag(unknown, 1);
    }

    // Perform the following intersect test to determine whether the relationship
    // with prim to the second shape could exist. Based on certain conditions
    // we will be able to determine that the relationship does exist and we
    // can perform the remaining steps to obtain all of the appropriate return bits.
    status = DodgyIntersectMain(prim_spec, unknown, ref mask, sectdims);

    // We've checked to make sure we don't have a memory error or an invalid shape.
    if (status != 0)
    {
      if (status == -2000)
      {
        status = -2004;
      }
      return (status);
    }

    resultmask = mask; //return result

    uint m_flags = mask & 39u;

    switch (method)
    {
      case 0:
      case 1:
        status = (1);
        break;

      case 2:
        status = ((mask & 2u) == 0) ? 0 : 1;
        break;

      case 3:
        status = ((mask & 1u) == 0) ? 0 : 1;
        break;

      case 4:
        status = ((mask & 56u)
                 == 0) ? 0 : 1;
        break;

      case 5:
        status = ((mask & 35u) == 0) ? 0 : 1;
        break;

      case 6:
      case 16:
        status = ((mask & (m_flags | 128u)) == 0) ? 0 : 1;
        break;

      case 7:
        status = ((mask & 128u) == 0) ? 0 : 1;
        break;

      case 8:
        status = ((mask & 128u) != 0 && m_flags == 0) ? 1 : 0;
        break;

      case 9:
        status = ((mask & 2048u)==0) ? 0 : 1;
        break;

      case 10:
        status = ((mask & 4096u)==0) ? 0 : 1;
        break;

      case 11:
        status = ((mask & 2048u) != 0 && m_flags == 0) ? 1 : 0;
        break;

      case 12:
        status = ((mask & 4096u) != 0 && m_flags == 0) ? 1 : 0;
        break;

      case 15:
        status = ((mask & 64u) == 0) ? 0 : 1;            
        break;

      case 13:
        status = ((mask & 128u) == 0) ? 0 : 1;
        if ( status != 0)
        {
          status = esri_iscontainedin(ref unknown.pt[0], prim_spec);
        }
        break;
    }

    return ((status == 0) ? -2000 : 0);
  }

  internal static int DodgyIntersectMain(
    SE_FEATURESPEC pfspec, 
    SgShapeRecord secondary, 
    ref uint mask_ptr, 
    int [ , ] sectdims)
  {
    ValueType cwin=null;
    SgShapeRecord d1=null, d2=null;
    SEARCHDATA sd = new SEARCHDATA();

    sd.mask = 32768;
    SgShapeRecord prim = pfspec.feat;
    sd.sf.feat = secondary;

    sd.sin = 0;
    sd.pin = 0;
    sd.comlength = 0.0;

    // Set pdim and sdim from the entity flags

    int haschains1 = 0;

    switch (prim.entity & 255)
    {
      case 1:
        sd.pdim = 0;
        break;

      case 2:
      case 4:
        sd.pdim = 1;
        haschains1 = esri_haschains(pfspec.feat);
        break;

      case 8:
        sd.pdim = 2;
        break;
    }

    int haschains2 = 0;

    switch (secondary.entity & 255)
    {
      case 1:
        sd.sdim = 0;
        break;

      case 2:
      case 4:
        sd.sdim = 1;
        haschains2 = esri_haschains(secondary);
        break;

      case 8:
        sd.sdim = 2;
        break;
    }


    sd.dims = sectdims;

    for (int ix = 0; ix < 3; ix++)
    {
      for (int i = 0; i < 3; i++)
      {
        sd.dims[ix,i] = -1;
      }
    }

    /* Next command may change later after another calc */

    if (sd.pdim > sd.sdim)
    {
      sd.dims[1,2] = sd.pdim;
      if ((sd.pdim - sd.sdim) > 1)
      {
        sd.dims[0,2] = sd.pdim-1;
      }
    }
    else if (sd.sdim > sd.pdim)
    {
      sd.dims[2,1] = sd.sdim;
      if ((sd.sdim - sd.pdim) > 1)
      {
        sd.dims[2, 0] = sd.sdim-1;
      }
    }

    sd.dims[2,2] = 2;

    // Always do the Box intersection test.

    if ((prim.win.maxx < secondary.win.minx) ||
        (prim.win.maxy < secondary.win.miny) ||
        (prim.win.minx > secondary.win.maxx) ||
        (prim.win.miny > secondary.win.maxy))
    {
      sd.dims[1,2] = sd.pdim;
      sd.dims[0,2] = sd.pdim-1;

      sd.dims[2,1] = sd.sdim;
      sd.dims[2,0] = sd.sdim-1;

      if(haschains1!=0)
      {
        sd.dims[0,2] = -1;
      }

      if ( haschains2 != 0)
      {
        sd.dims[2, 0] = -1;
      }

      mask_ptr = sd.mask;
      return (0);
    }

    if ((prim.entity == 1) && 
        (secondary.entity == 1))
    {
      sd.mask|= 6338;
      sd.dims[1,1]=0;
      
      mask_ptr = sd.mask;
      return (0);
    }

    if ((sd.pdim==0)&&(sd.sdim==0))
    {
      int Status=IntersectAllPointsInBBox(sd,pfspec);
      mask_ptr = sd.mask;
      return(Status);
    }

    /* Implicit else ... */

    int Status2=0;

    sd.polys = ((sd.pdim==2)?1:0)+((sd.sdim==2)?1:0);

    if ((pfspec._paths== null) && (sd.pdim>0))
    {// if necessary then access the rings, also for LINE x POLY
      Status2 = esri_accesspaths(pfspec, null);
      if ( Status2 != 0)
      {
        return (Status2);
      }
    }
    else
    {// one-shell PAreas : paths only defined on SF; special handling must be done.
      for (int onesec = pfspec.ifirstshell;onesec<pfspec.ilastshell;onesec++)
      {
        pfspec._shells[onesec].sected= 0;
      }
    }

    if(sd.sdim > 0)
    {
      /* ***********************************************/
      /* CALCULATE ACCESS PATHS                        */
      /* Must pass through the window which handles    */
      /* the case of LINE x POLY for instance. The     */
      /* other return a NULL pointer ... just testing  */
      /* sdim should be enough !?                      */
      /* ***********************************************/
      if (sd.sdim == 2)
      {
        cwin = null;
      }
      else
      {
        cwin = prim.win.Clone();
      }

      Status2 = esri_accesspaths(sd.sf, cwin);

      if( Status2 != 0)
      {
        return (Status2);
      }
    }

    if ((sd.pdim==0)||(sd.sdim==0))
    {
      esri_points2(sd,pfspec);
      mask_ptr = sd.mask;
      return (0);
    }

    sd.pflag = new byte[prim.numofpts];
    sd.sflag = new byte[secondary.numofpts];

    sd.ishell2 = 0;
    sd.ishell1 = 0;

    linetestdata cpLineTestData = new linetestdata();
    cpLineTestData.m_psd = sd;
    cpLineTestData.m_pf = pfspec;
    usertestDelegate userTest = new usertestDelegate(cpLineTestData.linetest);
    SR_X_SR_Range(pfspec, sd.sf, userTest, 1);

    //End result from Segments

    if (sd.dims[0,0] >= 0)
    {
      sd.mask|= 256;
    }

    if (sd.dims[1,1] >= 0)
    {
      sd.mask|= 128;
    }

    //one-dimensional and poly intersections that touch
    //i.e., end point of one arc touches another arc or a polygon.
    if (sd.polys == 0)
    {
      if(sd.dims[0,1] >= 0)
      {
        sd.mask|= 512;
      }

      if(sd.dims[1,0] >= 0)
      {
        sd.mask|= 1024;
      }
    }

    // ENDANALYSE: 
    int t1 = all_points_marked(pfspec, sd.pflag);
    int t2 = all_points_marked(sd.sf, sd.sflag);

    if ((t1!=0)&&(sd.pdim!=2))            
    {
      sd.mask|= 2048;        
    }

    if ((t2!=0)&&(sd.sdim!=2))
    {
      sd.mask|= 4096;       
    }

    if ((t1!=0)&&(t2!=0))
    {//double op.: exact match==equal. Note that distinct lines cannot be equal always.
      if (sd.pdim == sd.sdim)  //Equals-no-hole requires same dimension shapes
      {
          sd.mask|= 64; //1000000       
      }

      sd.mask|= 6146;
    }  

    if (!((2048 ==
          (sd.mask & 2048))     
          || (4096 ==
          (sd.mask & 4096))
           || (64 ==
          (sd.mask & 64))
          ||(1==(sd.mask & 1))))
    {     
      switch(sd.polys)
      {
        case 1:
          {
            PointInPolyshell(sd, pfspec);
              break;
          }

        case 2:
          SolveAreaResult2(sd, pfspec);

          break;
      }
    }

    switch (sd.polys)
    {
      case 0:
        if (((sd.mask & 1)==0) && (sd.comlength != 0.0))
        {
          bool overlaid = false;

          if ((sd.comlength >= prim.len ) || (sd.comlength >= secondary.len ))
          {

            if (((prim.entity & 4) == 0 )
            || ((secondary.entity & 4) == 0))
            {
              OVERLAYINFO OverlaySet = new OVERLAYINFO();
              long[]pzz = prim.zpt;
              long[]szz =	secondary.zpt;

              prim.zpt = null;
              secondary.zpt = null;

              Status2 = esri_overlay(prim, secondary, OverlaySet, ref d1);
              prim.zpt = pzz;
              secondary.zpt = szz;

              if (Status2 != 0)
              {
                return (Status2);
              }

              if ((OverlaySet.primary_remainder == null) || (OverlaySet.primary_remainder.numofpts <= 1))
        
              {
                sd.mask|= 2048;
              }

              if ((OverlaySet.secondary_remainder == null) || (OverlaySet.secondary_remainder.numofpts <= 1))
              {
                sd.mask|= 4096;
              }

              overlaid = true;
            }
          }

          if (!overlaid)
          {
            double delta = sd.comlength-prim.len;
      
            if (delta<0.0)
            {
              delta=-delta;
            }

            if (delta < 1.0 ) //very small tolerance for common subline
            {
              sd.mask |= 2048;
            }

            delta = sd.comlength-secondary.len;

            if (delta<0.0)
            {
              delta=-delta;
            }

            if (delta < 1.0 )
            {
              sd.mask |= 4096;
            }
          }
        }

        if ((sd.mask & 2048)==0)
        {
          sd.dims[1,2] = 1;
        }

        if ((sd.mask & 4096)==0)
        {
          sd.dims[2,1] = 1;
        }

        if(find_arc_all_identical(pfspec,sd.pflag)!=0)
        {
          sd.dims[0,2] = 0;
        }

        if(find_arc_all_identical(sd.sf,sd.sflag)!=0)
        {
          sd.dims[2,0] = 0;
        }

        if (haschains1 != 0)
        {
          sd.dims[0,2] = -1;
          sd.dims[0,1] = -1;
          sd.dims[0,0] = -1;
        }

        if ( haschains2 != 0)
        {
          sd.dims[2,0] = -1;
          sd.dims[1,0] = -1;
        }
        break;

      case 1:
        if (sd.pdim == 2)
        {
          sd.dims[1,2] = 2;
        }
        else
        {
          sd.dims[2,1] = 2;
        }

        if (sd.comlength != 0.0)
        {
          double delta;

          if (((prim.entity & 2) != 0) || ((secondary.entity & 2) != 0))
          {
            OVERLAYINFO LineSet = new OVERLAYINFO();
            short pentity = prim.entity;
            short sentity = secondary.entity;
            long[] pzz = prim.zpt;
            long[] szz = secondary.zpt;

            prim.zpt = null;
            secondary.zpt = null;

            prim.entity = (short)((((pentity & 256) != 0) ? 256 : 0) | 2);
            secondary.entity = (short)((((sentity & 256) != 0) ? 256 : 0) | 2);

            Status2 = esri_overlay(prim, secondary, LineSet, ref d2);
            prim.zpt = pzz;
            prim.entity = pentity;
            secondary.zpt = szz;
            secondary.entity = sentity;

            delta = 2.0;

            if (Status2 != 0)
            {
              return (Status2);
            }

            if (((sd.pdim == 1) &&
                 ((LineSet.primary_remainder == null) || (LineSet.primary_remainder.numofpts <= 1))) ||
                ((sd.sdim == 1) &&
                 ((LineSet.secondary_remainder == null) || (LineSet.secondary_remainder.numofpts <= 1))))
            {
              delta = 0.0;
            }
          }
          else if (sd.pdim == 1)
          {
            delta = sd.comlength-prim.len;
          }
          else
          {
            delta = sd.comlength-secondary.len;
          }

          if (delta<0.0)
          {
            delta=-delta;
          }

          double lendiff = 0.0;

          if (delta < 1.0)
          {
            if (prim.len > secondary.len)
            {
              lendiff = prim.len - secondary.len;
            }
            else
            {
              lendiff = secondary.len - prim.len;
            }
          }

          if ((delta >= 1.0) || (lendiff >= 1.0))
          {
            if (sd.pdim == 2)
            {
              sd.dims[0,2] = 1;
            }
            else
            {
              sd.dims[2,0] = 1;
            }
          }

          if ((sd.dims[1,1] == -1) && (delta < 1.0))
          {
            if ((sd.pdim == 1) && (sd.dims[1,2] == -1))
            {
              sd.mask |= 2048;
            }
            else if ((sd.sdim == 1) && (sd.dims[2,1] == -1))
            {
              sd.mask |= 4096;
            }
          }
        }
        else if (sd.pdim == 2)
        {
          sd.dims[0,2] = 1;
        }
        else
        {
          sd.dims[2,0] = 1;
        }

        if (haschains1 != 0)
        {
          sd.dims[0,2] = -1;
          sd.dims[0,1] = -1;
          sd.dims[0,0] = -1;
        }

        if ( haschains2 != 0)
        {
          sd.dims[2,0] = -1;
          sd.dims[1,0] = -1;
        }
        break;
    }

    mask_ptr = sd.mask;
    return (0);        
  }

  /* Now, must compare points to lines.*/
  internal static void markpoints(
    ref SgSimpleIntLine a,
    ref SgSimpleIntLine b,
    ref SgSimpleIntPoint ipt,
    int if1,
    int if2,
    byte emask,
    SEARCHDATA sd,
    SE_FEATURESPEC pf
    )
  {
    // Set up for area or line test. Determine
    // which end of which segment was intersected.
    int search_type = 0;
    
    double angle = 0;

    search_type = 0;

    if ((ipt.x == b.p1.x) && (ipt.y == b.p1.y))
    {
      search_type = 1;
      sd.sflag[if2] |= 1;
      if (sd.polys != 0)
      {
        angle = dowedge(ref a.p1, ref a.p2, ref b.p2);
      }

      int detmask = ((emask & 4)==0) ? 1 : 0;
      int firstse = (sd.pdim == 1) ? 1 : 0;

      if (sd.dims[firstse,detmask] < 0)
      {
        sd.dims[firstse,detmask]= 0;
      }
    }
    else if ((ipt.x == b.p2.x) && (ipt.y == b.p2.y))
    {
      //pntsg1b2
      search_type = 2;
      sd.sflag[if2+1] |= 1;
      if (sd.polys != 0)
      {
        angle = dowedge(ref a.p1, ref a.p2, ref b.p1);
      }
    
      int detmask = (emask & 8)==0 ? 1 : 0;
      int firstse = (sd.pdim == 1) ? 1 : 0;

      if (sd.dims[firstse,detmask] < 0)
      {
        sd.dims[firstse,detmask]= 0;
      }
    }
    else if ((ipt.x == a.p1.x) && (ipt.y == a.p1.y))
    {
      //pnta1sg1
      search_type = 3;
      sd.pflag[if1] |= 1;
      if (sd.polys != 0)
      {
        angle = dowedge(ref b.p1, ref b.p2, ref a.p2);
      }

      int detmask = (emask & 1)==0 ? 1 : 0;
      int secondse = (sd.sdim == 1) ? 1 : 0;

      if (sd.dims[detmask,secondse] < 0)
      {
        sd.dims[detmask,secondse]= 0;
      }
    }
    else if ((ipt.x == a.p2.x) && (ipt.y == a.p2.y))
    {
      //pnta2sg1
      search_type = 4;
      sd.pflag[if1+1] |= 1;

      if (sd.polys != 0)
      {
        angle = dowedge(ref b.p1, ref b.p2, ref a.p1);
      }

      int detmask = (emask & 2)==0 ? 1 : 0;
      int secondse = (sd.sdim == 1) ? 1 : 0;

      if (sd.dims[detmask,secondse] < 0)
      {
        sd.dims[detmask,secondse]= 0;
      }
    }

    if (search_type==0)
    {// Both interior intersections.
      sd.mask|= 1;

      if (sd.sdim == 2)
      {
        sd.pin|= 0x3;
      }

      if (sd.pdim == 2)
      {
        sd.sin|= 0x3;
      }

      switch (sd.polys)
      {
        case 0:
          if (sd.dims[1,1] < 0)
          {
            sd.dims[1,1] = 0;
          }
          break;

        case 1:
          sd.dims[1,1] = 1;

          if (sd.pdim == 1)
          {
            //segment x POLY
            if (sd.dims[1,0] < 0)
            {
              sd.dims[1,0] = 0;
            }

            sd.dims[1,2] = 1;

            ref SE_SHELL s = ref pf._shells[sd.ishell1];

            if (((pf.feat.pt[s.ifirst].x == a.p1.x) && 
              (pf.feat.pt[s.ifirst].y == a.p1.y)) ||
              ((pf.feat.pt[s.ilast].x == a.p1.x) && 
              (pf.feat.pt[s.ilast].y == a.p1.y)))
            {
              // Vertex is intersection.
              // Get whether or not point is within or without area.
              if (esri_iscontainedin(ref a.p1, sd.sf) != 0)
              {
                if (sd.dims[0,1] < 0) sd.dims[0,1] = 0;
              }
              else
              {
                if (sd.dims[0,2] < 0) sd.dims[0,2] = 0;
              }
            }

            if (((pf.feat.pt[s.ifirst].x == a.p2.x) && 
              (pf.feat.pt[s.ifirst].y == a.p2.y)) ||
              ((pf.feat.pt[s.ilast].x == a.p2.x) && 
              (pf.feat.pt[s.ilast].y == a.p2.y)))
            {
              // Vertex is intersection.
              // Get whether or not point is within or without area.
              if (esri_iscontainedin(ref a.p2, sd.sf) != 0)
              {
                if (sd.dims[0,1] < 0) sd.dims[0,1] = 0;
              }
              else
              {
                if (sd.dims[0,2] < 0) sd.dims[0,2] = 0;
              }
            }
          }
          else
          {
            //POLY x segment
            if (sd.dims[0,1] < 0)
            {
              sd.dims[0,1] = 0;
            }

            sd.dims[2,1] = 1;
            ref SE_SHELL s = ref sd.sf._shells[sd.ishell2];

            if (((sd.sf.feat.pt[s.ifirst].x == b.p1.x) && 
              (sd.sf.feat.pt[s.ifirst].y == b.p1.y)) ||
              ((sd.sf.feat.pt[s.ilast].x == b.p1.x) && 
              (sd.sf.feat.pt[s.ilast].y == b.p1.y)))
            {
              // Vertex is intersection.
              // Get whether or not point is within or without area.
              if (esri_iscontainedin(ref b.p1,pf) != 0)
              {
                if (sd.dims[1,0] < 0) sd.dims[1,0] = 0;
              }
              else
              {
                if (sd.dims[2,0] < 0) sd.dims[2,0] = 0;
              }
            }

            if (((sd.sf.feat.pt[s.ifirst].x == b.p2.x) && 
              (sd.sf.feat.pt[s.ifirst].y == b.p2.y)) ||
              ((sd.sf.feat.pt[s.ilast].x == b.p2.x) && 
              (sd.sf.feat.pt[s.ilast].y == b.p2.y)))
            {
              // Vertex is intersection.
              // Get whether or not point is within or without area.
              if (esri_iscontainedin(ref b.p2,pf) != 0)
              {
                if (sd.dims[1,0] < 0) sd.dims[1,0] = 0;
              }
              else
              {
                if (sd.dims[2,0] < 0) sd.dims[2,0] = 0;
              }
            }
          }
          break;

        case 2:
          if (sd.dims[0,0] < 0) sd.dims[0,0] = 0;

          sd.dims[0,1] = 1;
          sd.dims[0,2] = 1;

          sd.dims[1,0] = 1;
          sd.dims[1,1] = 2;
          sd.dims[1,2] = 2;

          sd.dims[2,0] = 1;
          sd.dims[2,1] = 2;
          break;
      }            
    }
    else
    {// At least one vertex touches the other structure.
     // Must check for angular intersect on interior
     // AND point only touches boundery intersections.

      sd.mask|= 4;

      if (sd.polys != 0)
      {
        if (search_type < 3)
        {
          sd.pflag[if1]|= 2;

          if (sd.pdim == 2)
          {
            if (angle > 0.0)
            {
              sd.sin|= 0x1;
              sd.dims[1,1] = sd.sdim;

              if (sd.sdim == 2)
              {
                sd.pin|= 0x3;
                sd.dims[1,2]=2;
                sd.dims[1,0]=1;
              }
            }
            else
            {
              sd.sin|= 0x2;
              sd.dims[2,1]=2;
            }
          }
        }
        else
        {
          sd.sflag[if2]|= 2;

          if (sd.sdim == 2)
          {
            if (angle > 0.0)
            {
              sd.pin|= 0x1;
              sd.dims[1,1] = sd.pdim;
          
              if (sd.pdim == 2)
              {
                sd.sin|= 0x3;
                sd.dims[2,1]=2;
                sd.dims[0,1]=1;
              }
            }
            else
            {
              sd.pin|= 0x2;
              sd.dims[1,2]=2;
            }
          }
        }
      }
    }

    return;
  }

  /********************************************************
  * For polygons, one vertex of one line inside the other
  * is sufficent to generate a true output. This function
  * sorts that issue out for single poly queries.
  ********************************************************/
  internal static void PointInPolyshell(
    SEARCHDATA sd, 
    SE_FEATURESPEC pf)
  {
    SE_FEATURESPEC secondary;
    SE_FEATURESPEC primary;
    byte[] flag;
    byte pInPoly;
    byte sInPoly;
    int inverted = 0;
    int err = 0;
    OVERLAYINFO ovinfo = new OVERLAYINFO();
    SgSimpleIntPoint testpt = default(SgSimpleIntPoint);

    if ((pf.feat.entity & 8) != 0)
    {
      inverted = 1;
      secondary = pf;
      primary = sd.sf;
      flag = sd.sflag;
      pInPoly = ((sd.sin & 1) == 0) ? (byte)0 : (byte)1;
      sInPoly = ((sd.sin & 2) == 0) ? (byte)0 : (byte)1;
    }
    else
    {
      secondary = sd.sf;
      primary = pf;
      flag = sd.pflag;
      pInPoly = ((sd.pin & 1) == 0) ? (byte)0 : (byte)1;
      sInPoly = ((sd.pin & 2) == 0) ? (byte)0 : (byte)1;
    }    

    /* In the case of used shells, check the intersected ones do we see anything
       inside a poly ?*/
    for (int ifs = primary.ifirstshell; ifs < primary.ilastshell; ifs++)
    {
      ref SE_SHELL usedshell = ref primary._shells[ifs];

      if (usedshell.sected == 0)
      {
        if (esri_iscontainedin(ref primary.feat.pt[usedshell.ifirst],
                                secondary) != 0)
        {
          pInPoly = 1;
          sd.dims[1,1] = 1;
          if (inverted != 0)
          {
            sd.dims[1,0] = 0;
          }
          else
          {
            sd.dims[0,1] = 0;
          }
        }
        else
        {
          sInPoly = 1;
          if (inverted != 0)
          {
            sd.dims[2,0] = 0;
          }
          else
          {
            sd.dims[0,2] = 0;
          }
        }
      }
      else
      {
        /* This is actually quite tricky: The internal point
         of the curves or line cannot be certain to be disjointed if they land on edges
         of the other shell for which no intersection was searched for.
         Lines and Arcs: pick a minator vertex
         Arcs: pick in between */
        int i = usedshell.ifirst;
        int rxindex = usedshell.ifirst;

        int jump = usedshell.ilast;

        if ((usedshell.win.minx == usedshell.win.maxx) &&
        (usedshell.win.miny == usedshell.win.maxy))
        { /* Nothing searched; if inside then w.l.o.g.
           we miss boundary case;otherwise skip this shell */
          if (flag[i]!=0)
          {
            continue;
          }
        }


        for (;i<=jump;i++,rxindex++)
        {
          if ((flag[i]&12)!=0)
          {
            continue;
          }

          if (i==jump)
          { /* Last */
            if (flag[i]!=0)
            {
              continue;
            }
            testpt = primary.feat.pt[rxindex];
          }
          else
          {
            if ((flag[i]&2)!=0)
            {
              err = 1;
              if (flag[i]==2)
              {
                testpt = primary.feat.pt[rxindex];
              }
              else
              {
                continue;
              }          
            }
            else if (((flag[i]!=0)||(flag[i+1]!=0)))
            {//Multi-possibilities. Take the in-between-in-the-middle-y point..
              /* There is then at least TWO indifferent points that could decide in this
                 way! So candidates are START, MIDDLE, END. How on earth do we make sure
                 that we touch at most two? It is possible that we miss some
                 - but it is hard to argue in a robust way then, at least after the fact. 
                 - but it is easier when providing the Shells to the intersection test. */
              if (flag[i]==0)
              {
                testpt = primary.feat.pt[rxindex];
              }
              else if (flag[i+1]==0)
              {
                testpt = primary.feat.pt[rxindex + 1];
              }
              else
              {// Best choice.
                testpt.x = primary.feat.pt[rxindex].x + (
                           (primary.feat.pt[rxindex+1].x-
                            primary.feat.pt[rxindex].x)/2);
              
                testpt.y = primary.feat.pt[rxindex].y +
                           ((primary.feat.pt[rxindex+1].y -
                             primary.feat.pt[rxindex].y)/2);
              }
            }
            else
            {
              continue;
            }
          }

          /* Now, actually perform containment test BUT
             also check whether it is linestart or end */
          if (esri_iscontainedin(ref testpt,
                                secondary) != 0)
          {
            pInPoly = 1;
            if (testpt.op_Equality(ref primary.feat.pt[usedshell.ifirst]) ||
                 testpt.op_Equality(ref primary.feat.pt[usedshell.ilast]))
            {
              if (inverted != 0)
              {
                sd.dims[1,0] = 0;
              }
              else
              {
                sd.dims[0,1] = 0;
              }
            }
          }
          else
          {
            sInPoly = 1;
            if (testpt.op_Equality(ref primary.feat.pt[usedshell.ifirst]) || testpt.op_Equality(ref primary.feat.pt[usedshell.ilast]))
            {
              if (inverted != 0)
              {
                sd.dims[2,0] = 0;
              }
              else
              {
                sd.dims[0,2] = 0;
              }
            }
          }
        } /* End loop over all flags of used shell*/
      }
    } /*End loop over all used shells */

    /* Set masks */
    /* It is possible that f1 is contained in f2, but their holes...
       (because answers are equal there aka: H2ISC); then of course
       the contained area and the holes of f2 intersect necessarily. */
    if (pInPoly!=0 && sInPoly==0)
    {
      if (err!=0)
      {
        int mystatus = esri_overlay(secondary.feat,primary.feat,ovinfo);
        if ((mystatus==0)&&(ovinfo.primary_remainder!=null))
        {
          sInPoly = 1;
        }
      }
    }
    else if ((pInPoly == 0) && (sInPoly != 0))
    {/* Actually, in the above case, we could well have the
          status that the areas ARE identical. Must catch this
          case... */

      if (err!=0)
      {
        int mystatus = esri_overlay(secondary.feat,primary.feat,ovinfo);
        if ((mystatus==0)&&(ovinfo.common_area!=null)&&(ovinfo.common_area.numofpts > 0))
        {/* Try to find something on the diff */
          OVERLAYINFO ovtmp = new OVERLAYINFO();
          short    tmpentity;
          long[]   tmpzt;
          SgShapeRecord ovl=null;
          tmpentity = secondary.feat.entity;
          tmpzt = secondary.feat.zpt;

          secondary.feat.entity = 2;
          secondary.feat.zpt = null;

          mystatus = esri_overlay(ovinfo.common_area,secondary.feat,ovtmp,ref ovl);
          secondary.feat.entity = tmpentity;
          secondary.feat.zpt = tmpzt;

          if ((mystatus == 0)&& (ovtmp.primary_remainder != null))
          {/* if the area of the common area IS changed in this way then
              there must have been a missing point somewhere! */
            pInPoly=1;
          }
        }
      }
    }

    if (pInPoly!=0)
    {
      sd.dims[1,1] = 1;
      sd.mask|= 128;
    }
    if (sInPoly!=0)
    {
      if (inverted != 0)
      {
        sd.dims[2,1]=1;
      }
      else
      {
        sd.dims[1,2]=1;
      }
    }
    else
    {
      sd.mask|= (uint)((inverted != 0)?4096:2048);
    }
  }

  internal static int all_points_marked(
    SE_FEATURESPEC fs,
    byte[] flags
    )
  {
    int ret = 0;

    int theShell = fs.ifirstshell;

    for (;theShell < fs.ilastshell;theShell++)
    {
      int thispoint = fs._shells[theShell].ifirst;
      int lastpoint = fs._shells[theShell].ilast;
      while (thispoint < lastpoint)
      {
        if (flags[thispoint] < 4) 
        {
          break;
        }
        thispoint++;
      }

      if (thispoint != lastpoint) 
      {
        ret = 0;
        break;
      }
    }

    if (theShell == fs.ilastshell)
    {
      ret = 1;
    }

    return (ret);
  }

  internal static void SolveAreaResult2(
    SEARCHDATA sd, 
    SE_FEATURESPEC pfspec)
  {
    uint mask1;
    uint mask2;

    mask2 = esri_atunglaubq(sd.sf,pfspec,sd,0);
    mask1 = esri_atunglaubq(pfspec,sd.sf,sd,1);

    if (((mask1 | mask2) & 1u) != 0)
    {
      sd.dims[1,1] = 2;
      sd.mask|= 128;
    }

    mask2|= sd.sin;
    mask1|= sd.pin;

    if (mask2 == 1u)
    {
      sd.mask|= 4096;         
    }

    if (mask1 == 1u)
    {
      sd.mask|= 2048;         
    }

    if ((mask1 & 2u) != 0)
    {
      sd.dims[0,2] = 1;
      sd.dims[1,2] = 2;
    }

    if ((mask2 & 2u) != 0)
    {
      sd.dims[2,0] = 1;
      sd.dims[2,1] = 2;
    }
  }

}
