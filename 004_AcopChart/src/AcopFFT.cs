/*
 * Computes a discrete Fourier transform of real samples and derives from it a spectrum, a phase,
 * real or imaginary parts, or an inverse transform, plus a peak estimate. fFT copies the input
 * into q_array and sets data_size, half_size and reverseFFT before calling c_fourier, which reads
 * those fields. c_fourier splits even lengths into halves recursively, sums odd or two-point
 * pieces directly, and leaves the result in adr0_r and adr0_i. fFT reshapes that result per mode
 * into f_array and the caller's array, and max_find then scans f_array. Buffers persist between
 * calls and are regrown only for a larger input.
 */
namespace AcopChart {
	using System;
	
	//**
	// routines for FFT computation
	//
	// Present limit is 2**19=512*1024
	//
	// C, C++ Implementation of FFT - using Fourier Series Summation
	//
	// reverseFFT=1: from imaginary to real; reverseFFT=0: normal FFT
    internal class AcopFFT {
		private int data_size, half_size;
		private int ary_size;
		private int reverseFFT;
		/// <summary>
		/// The adr arrays are twice n_points long because each recursion level of length L parks
		/// its partial result at offsets L to 2L-1, in adr0 for one branch and in adr1 for the
		/// other.
		/// </summary>
		private float[] q_array,f_array;
		private float[] adr0_r, adr0_i, adr1_r, adr1_i;

		//-------------------------------------------
		// constructor
		public AcopFFT() {
		}

		//-------------------------------------
		// with the output of FFT (real part,imaginary part) in x_array and outf_array
		// perform other calculations and put the result in outf_array
		// int fftMode: 1=spectrum, 2=phase, 3=spectrum+phase, 4=realpart+imaginarypart
		//		  5=real part, 6=imaginary part, 7=real from imaginary (reverse FFT)
		// return 0: OK, -1: error
		public int fFT(int n_points, double[] x_array, double[] outf_array, double[] maxPerCut, int fftMode) {
			// Output length depends on the mode: for 8 points, spectrum fills outf_array[0..4] and
			// zeroes [5..7], while FFT_RI fills all 8, with real parts in 0..4 and imaginary parts
			// from index 5. maxPerCut[1] and maxPerCut[2] are passed as percent and cut, and the
			// result goes into maxPerCut[0].
			int i,j,k;
			int[] error=new int[1];

			// set the basic dimension
			if( n_points<2 || n_points>AcopConst.max_points )
				return -1;
			
			// allocate space
			if( q_array==null || n_points>ary_size ) {
				q_array=new float[n_points];
				f_array=new float[n_points];
				adr0_r=new float[n_points*2];
				adr0_i=new float[n_points*2];
				adr1_r=new float[n_points*2];
				adr1_i=new float[n_points*2];
				ary_size=n_points;
			}
			else {
				for(i=0; i<n_points; ++i) {
					adr0_r[i]=0;  adr0_i[i]=0;
					adr1_r[i]=0;  adr1_i[i]=0;
				}
			}
			
			// convert double array into float array
			for(j=0; j<n_points; ++j)
				q_array[j]=(float)x_array[j];

			// basic routine for FFT
			half_size=n_points/2;
			k=n_points%2;
			data_size=n_points;
			reverseFFT=fftMode==AcopConst.FFT_RI_INVERSE ? 1 : 0;
			c_fourier(data_size, 0);

			// adjustment for positive-only frequency component
			if( fftMode<AcopConst.FFT_SP || fftMode==AcopConst.FFT_REAL ||  fftMode==AcopConst.FFT_IMAGINARY ) {
				for(i=half_size; i<n_points; ++i) {
					f_array[i]=0;
					outf_array[i]=0;
				}
			}
			if( k!=0 ) {
				f_array[n_points-1]=0;
			}
			
			// take out imaginary part		
			for(j=0; j<=half_size; ++j) {
				if( fftMode==AcopConst.FFT_SPEKTRUM || fftMode==AcopConst.FFT_SP ) {
					f_array[j]=(float)Math.Sqrt(adr0_r[j]*adr0_r[j]+adr0_i[j]*adr0_i[j]);
					if( fftMode==AcopConst.FFT_SP && j>0 && j+half_size<n_points )
						f_array[j+half_size]=(float)Math.Atan2(adr0_i[j],adr0_r[j]);
				}
				else if( fftMode==AcopConst.FFT_PHASE )
					f_array[j]=(float)Math.Atan2(adr0_i[j],adr0_r[j]);
				else if( fftMode==AcopConst.FFT_RI ) {
					f_array[j]=adr0_r[j];
					if( j>0 && j+half_size<n_points )
						f_array[j+half_size]=adr0_i[j];
				}	
				else if( fftMode==AcopConst.FFT_REAL )
					f_array[j]=adr0_r[j];
				else if( fftMode==AcopConst.FFT_IMAGINARY)
					f_array[j]=adr0_i[j];
				else {
					// Handles FFT_RI_INVERSE and any other code by copying the real parts across
					// the full length.
					f_array[j]=adr0_r[j];
					if( j>0 && j+half_size<n_points )
						f_array[j+half_size]=adr0_r[j+half_size];
				}
			}
			
			// copy new array into output
			for(j=0; j<n_points; ++j) {
				if( (fftMode<AcopConst.FFT_SP || fftMode==AcopConst.FFT_REAL ||
				  fftMode==AcopConst.FFT_IMAGINARY) && j>half_size )
					break;
				outf_array[j]=f_array[j];
			}
			// find maximum
			maxPerCut[0]=max_find(half_size,error, maxPerCut[1], maxPerCut[2]);
			return 0;
		}

		//---------------------------------------------
		// the first point
		private double max_find(int size, int[] error, double percent, double cut) {
			// Finds the largest of f_array[0..size], then returns the centroid index of all bins
			// above percent times that peak. For example, values {0,1,4,3,0} with percent 0.5 keep
			// bins 2 and 3, giving (4*2+3*3)/7 ≈ 2.43. Bit 1 of error[0] marks a near-zero sum, in
			// which case the peak index is returned; bit 2 marks a centroid more than cut away
			// from the peak.
			error[0]=0;
			//---------
			// first point
			double y,z;
			y=f_array[0];
			int noptimum=0;
			for(int i=0; i<=size; ++i) {
				if( f_array[i]>y ) {
					y=f_array[i];
					noptimum=i;
				}
			}
			
			//--------
			// third point
			y=y*percent;
			z=0.0;
			double x=0.0;
			for(int i=0; i<=size; ++i) {
				if( f_array[i]>y ) {
					z=z+f_array[i];
					x=x+f_array[i]*i;
				}
			}
			if( z<AcopConst.zero_check ) {
				x=noptimum;
				error[0]|=1;
			}
			else
				x=x/z;

			// second point
			if( Math.Abs(x-noptimum)>cut )
				error[0]|=2;
			
			return x;
		}
		
		//------------------------------------------
		// routines for Fourier transform
		//------------------------------------------
		private void c_fourier(int now_data, int n_call) {
			// now_data is the length of the current piece and n_call is its first sample index;
			// its samples lie data_size/now_data apart. For 12 points the root splits into two
			// pieces of length 6 at offsets 0 and 1, each of those splits into pieces of length 3,
			// and c_fourier(3,2) sums q_array[2], q_array[6] and q_array[10] directly.
			int i,j,k;
			int n,intoAdr1,mirrored;
			float wert_x,wert_y;
			int half=now_data/2;
	
			// normal condition
			if( (now_data%2==0) && (now_data>2) ) {
				c_fourier(half,n_call);
				c_fourier(half,n_call+data_size/now_data);
		  
				i=now_data;
				intoAdr1=0;
				n=0;
				// Below the root the result goes to offset now_data, where the parent reads it;
				// the branch whose n_call has reached the parent's stride writes into adr1, the
				// other into adr0.
				if( data_size>now_data) {
					if( n_call>=half_size/now_data )
						intoAdr1=1;
					n=n+i;
				}
		  
				i=now_data/2;
				// Butterfly with twiddle angle 2*pi*j/now_data: sum_x and sum_y are the odd branch
				// multiplied by e^(-i*angle), with the angle negated for the inverse. The halving
				// at each level, together with the base-case division, scales the forward result
				// by 1/N overall; the inverse doubles back to undo the halving.
				for(wert_y=1, wert_x=0, j=0; j<half; ++j) {
					if( j!=0 ) {
						wert_x=(float)Math.PI*j/half;
				
						if( reverseFFT!=0 )
							wert_x=-wert_x;
				
						wert_y=(float)Math.Cos(wert_x);
						wert_x=(float)Math.Sin(wert_x);
					}
					
					float sum_x=adr1_r[j+i]*wert_y+adr1_i[j+i]*wert_x;
					float sum_y=-adr1_r[j+i]*wert_x+adr1_i[j+i]*wert_y;
				
					if( intoAdr1==0 ) {
						adr0_r[j+n]=(adr0_r[j+i]+sum_x)/2;
						adr0_i[j+n]=(adr0_i[j+i]+sum_y)/2;
						if( reverseFFT!=0) {
							adr0_r[j+n]=adr0_r[j+n]*2;
							adr0_i[j+n]=adr0_i[j+n]*2;
						}
					}
					else {
						adr1_r[j+n]=(adr0_r[j+i]+sum_x)/2;
						adr1_i[j+n]=(adr0_i[j+i]+sum_y)/2;
				
						if( reverseFFT!=0) {
							adr1_r[j+n]=adr1_r[j+n]*2;
							adr1_i[j+n]=adr1_i[j+n]*2;
						}
					}
					
					// At the root of a forward transform only the lower half is stored; the
					// inverse also fills the upper real parts. The imaginary upper half is written
					// only below the root.
					if( data_size!=now_data || reverseFFT!=0 ) {
						if( intoAdr1==0 ) {
							adr0_r[j+n+half]=(adr0_r[j+i]-sum_x)/2;
							if( reverseFFT!=0 )
								adr0_r[j+n+half]=adr0_r[j+n+half]*2;
						}
						else {
							adr1_r[j+n+half]=(adr0_r[j+i]-sum_x)/2;
							if( reverseFFT!=0 )
								adr1_r[j+n+half]=adr1_r[j+n+half]*2;
						}
						if( data_size!=now_data ) {
							if( intoAdr1==0 ) {
								adr0_i[j+n+half]=(adr0_i[j+i]-sum_y)/2;
								if( reverseFFT!=0 )
									adr0_i[j+n+half]=adr0_i[j+n+half]*2;
							}
							else {
								adr1_i[j+n+half]=(adr0_i[j+i]-sum_y)/2;
								if( reverseFFT!=0 )
									adr1_i[j+n+half]=adr1_i[j+n+half]*2;
							}
						}
					}
				}

				// Bin half_size is recomputed at the root as the alternating sum of all samples;
				// for example, {1,-1,1,-1} gives 4, which the forward case divides by 4 to get 1.
				if( data_size==now_data ) {
					adr0_r[half_size]=0;
					adr0_i[half_size]=0;
					for(i=0; i<data_size; ++i) {
						if( reverseFFT!=0 && i>half )
							j=data_size-i;
						else
							j=i;
						if( (i%2)==0 )
							adr0_r[half_size]=adr0_r[half_size]+q_array[j];
						else
							adr0_r[half_size]=adr0_r[half_size]-q_array[j];
					}
			
					if( reverseFFT==0 )
						adr0_r[half_size]=adr0_r[half_size]/data_size;
				}
				return;
			}
			
			//--------------------------------------------
			// modified condition (now_data==2,3,...)
			if( n_call*now_data*2<data_size )
				intoAdr1=0;
			else
				intoAdr1=1;
				
			n=0;
			if( data_size!=now_data )
				n=now_data;

			// A two-point piece below the root has its samples half_size apart, so the forward
			// result is their half-sum and half-difference.
			if( data_size!=now_data && now_data==2 ) {
				if( reverseFFT==0 ) {
			  		if( intoAdr1==0 ) {
						adr0_r[n]=(q_array[n_call]+q_array[n_call+half_size])/2;
				  		adr0_r[n+1]=(q_array[n_call]-q_array[n_call+half_size])/2;
					}
					else {
				  		adr1_r[n]=(q_array[n_call]+q_array[n_call+half_size])/2;
				  		adr1_r[n+1]=(q_array[n_call]-q_array[n_call+half_size])/2;
					}
					return;
				}
				
				// reverse FFT
				j=n_call+half_size;
				if( j>half_size ) {
					j=data_size-j;
					k=1;
				}
				else
					k=0;
				
				if( intoAdr1==0 ) {
					adr0_r[n]=q_array[n_call]+q_array[j];
					adr0_r[n+1]=q_array[n_call]-q_array[j];
				}
				else {
					adr1_r[n]=q_array[n_call]+q_array[j];
					adr1_r[n+1]=q_array[n_call]-q_array[j];
				}
				
				if( j+half_size<data_size) {
					if( k==0 ) {
						if( intoAdr1==0 ) {
							adr0_i[n]=q_array[j+half_size];
							adr0_i[n+1]=-q_array[j+half_size];
						}
						else {
							adr1_i[n]=q_array[j+half_size];
							adr1_i[n+1]=-q_array[j+half_size];
						}
					}
					else {
						if( intoAdr1==0 ) {
							adr0_i[n]=-q_array[j+half_size];
							adr0_i[n+1]=q_array[j+half_size];
						}
						else {
							adr1_i[n]=-q_array[j+half_size];
							adr1_i[n+1]=q_array[j+half_size];
						}
					}
				}
				
				if( n_call!=0 ) {
					if( intoAdr1==0 ) {
						adr0_i[n]=adr0_i[n]+q_array[n_call+half_size];
						adr0_i[n+1]=adr0_i[n+1]+q_array[n_call+half_size];
					}
					else {
						adr1_i[n]=adr1_i[n]+q_array[n_call+half_size];
						adr1_i[n+1]=adr1_i[n+1]+q_array[n_call+half_size];
					}
				}
				
				return;
			}
	
			// start, for condition general
			if( data_size==now_data ) {
				// When the whole input has odd length or length 2, the root sums directly: bins 0
				// to half_size for the forward transform, every bin for the inverse.
				if( reverseFFT!=0 )
					half=data_size;
				else
					half=half_size+1;
			}
			else
				half=now_data;
			
			wert_y=1;
			wert_x=0;
			for(i=0; i<half; ++i) {
				if( intoAdr1==0 ) {
					adr0_r[n+i]=0;  adr0_i[n+i]=0;
				}
				else {
					adr1_r[n+i]=0;  adr1_i[n+i]=0;
				}
		    
				for(k=0; k<now_data; ++k) {
					if( k==0 ) {
						wert_y=1; wert_x=0;
					}
					else if( i!=0 && k!=0 ) {
						// Angle -2*pi*i*k/now_data for the forward transform,
						// sign flipped for the inverse.
						wert_x=(float)(-2*Math.PI*i*k/now_data);
						if( reverseFFT!=0 )
							wert_x=-wert_x;
				
						wert_y=(float)Math.Cos(wert_x);
						wert_x=(float)Math.Sin(wert_x);
					}
					
					j=n_call+data_size/now_data*k;
					if( reverseFFT!=0 && j>half_size ) {
						j=data_size-j;
						mirrored=1;
					}
					else
						mirrored=0;
					
					if( i==0 || k==0 ) {
						if( intoAdr1==0 )
							adr0_r[n+i]=adr0_r[n+i]+q_array[j];
						else
							adr1_r[n+i]=adr1_r[n+i]+q_array[j];
					}
					else {
						if( intoAdr1==0 )
							adr0_r[n+i]=adr0_r[n+i]+q_array[j]*wert_y;
						else
							adr1_r[n+i]=adr1_r[n+i]+q_array[j]*wert_y;
					}

					if( (reverseFFT==0 && now_data!=2) || (reverseFFT!=0 && data_size!=now_data) ) {
						if( intoAdr1==0 )
							adr0_i[n+i]=adr0_i[n+i]+q_array[j]*wert_x;
						else
							adr1_i[n+i]=adr1_i[n+i]+q_array[j]*wert_x;
					}
					
					if( reverseFFT!=0 && j!=0 ) {
						// Skips the imaginary term of bin half_size for an even length, since
						// j+half_size would equal data_size and fall outside the packed layout.
						if(!(j==half_size && data_size%2==0)) {
							if( mirrored==0 ) {
								if (intoAdr1==0)
									adr0_r[n+i]=adr0_r[n+i]-q_array[j+half_size]*wert_x;
								else
									adr1_r[n+i]=adr1_r[n+i]-q_array[j+half_size]*wert_x;
							}
							else {
								if (intoAdr1==0)
									adr0_r[n+i]=adr0_r[n+i]+q_array[j+half_size]*wert_x;
								else
									adr1_r[n+i]=adr1_r[n+i]+q_array[j+half_size]*wert_x;
							}
							
							if( data_size!=now_data ) {
								if( mirrored==0 ) {
									if( intoAdr1==0 )
										adr0_i[n+i]=adr0_i[n+i]+q_array[j+half_size]*wert_y;
									else
										adr1_i[n+i]=adr1_i[n+i]+q_array[j+half_size]*wert_y;
								}
								else {
									if( intoAdr1==0 )
										adr0_i[n+i]=adr0_i[n+i]-q_array[j+half_size]*wert_y;
									else
										adr1_i[n+i]=adr1_i[n+i]-q_array[j+half_size]*wert_y;
								}
							}
						}
					}
				}
			
				if( reverseFFT==0 ) {
					if( intoAdr1==0 )
						adr0_r[n+i] = adr0_r[n+i]/now_data;
					else
						adr1_r[n+i] = adr1_r[n+i]/now_data;
					
				  	if( now_data!=2 ) {
						if( intoAdr1==0 )
				  			adr0_i[n+i] = adr0_i[n+i]/now_data;
						else
				  			adr1_i[n+i] = adr1_i[n+i]/now_data;
					}
				}
			}
		}
    }
}
