# Drought analysis screen: a drought index (SPI, PN, RAI, Deciles) of each station's monthly
# precipitation, with its plots and, given station coordinates, its maps and NetCDF grids.
# Settings: Drought_Analysisi.Renviron. Log: outputDir/Drought_Analysis.log

source("MELRARIO_Lib.r")
source("Drought_Lib.r")
s <- read.settings("Drought_Analysisi.Renviron",
                   c("inputDir", "outputDir", "coord_file", "shape_file", "StationName", "Pattern", "Column_Data",
                     "sep.data", "Time_Interval", "Index", "Month_Aggreg", "Fixed_Period", "Year_Ini", "Year_Fin",
                     "Period_Length", "Netcdf", "Plot_All", "Year_Ini_Plot", "Month_Ini_Plot", "Year_Fin_Plot",
                     "Month_Fin_Plot", "Interpolation", "IDP"))
write.log <- log.writer(file.path(s$outputDir, "Drought_Analysis.log"))

run.process(write.log, {
  if (s$Time_Interval == "Yearly") stop("The drought indices need monthly, daily or hourly series")
  k <- as.integer(s$Month_Aggreg)
  totals <- lapply(read.stations(s$inputDir, s$Pattern, s$StationName, s$Column_Data, s$sep.data), monthly.totals)
  # Months are counted as year * 12 + month - 1 over the span of all stations.
  keys <- unlist(lapply(totals, function(t) t$Year * 12 + t$Month - 1))
  months <- seq(min(keys), max(keys))
  index <- sapply(names(totals), function(name) {
    t <- totals[[name]]
    reference <- if (s$Fixed_Period == "YES") t$Year >= as.integer(s$Year_Ini) & t$Year <= as.integer(s$Year_Fin) else
      t$Year < t$Year[1] + as.integer(s$Period_Length)
    if (!any(reference)) stop("Station ", name, " has no month in the reference period")
    write.log(name, ": ", nrow(t), " months, reference ", min(t$Year[reference]), "-", max(t$Year[reference]))
    value <- drought.index(s$Index, as.vector(stats::filter(t$Value, rep(1, k), sides = 1)), t$Month, reference)
    value[match(months, t$Year * 12 + t$Month - 1)]
  })
  index <- matrix(index, nrow = length(months), dimnames = list(NULL, names(totals)))
  label <- sprintf("%04d-%02d", months %/% 12, months %% 12 + 1)
  name <- paste0(s$Index, "_", k)
  write.table(data.frame(Date = label, index, check.names = FALSE), file.path(s$outputDir, paste0(name, ".csv")),
              sep = s$sep.data, row.names = FALSE, quote = FALSE)
  window <- if (s$Plot_All == "YES" || "" %in% c(s$Year_Ini_Plot, s$Month_Ini_Plot, s$Year_Fin_Plot, s$Month_Fin_Plot))
    rep(TRUE, length(months)) else
    months >= as.integer(s$Year_Ini_Plot) * 12 + as.integer(s$Month_Ini_Plot) - 1 &
    months <= as.integer(s$Year_Fin_Plot) * 12 + as.integer(s$Month_Fin_Plot) - 1
  if (!any(window)) stop("No month between the plot window's start and end")
  pdf(file.path(s$outputDir, paste0(name, ".pdf")))
  dates <- as.Date(paste0(label, "-01"))
  for (station in colnames(index)) {
    plot(dates[window], index[window, station], type = "h", lwd = 2, main = paste(station, name),
         xlab = "Month", ylab = s$Index, col = ifelse(index[window, station] < 0, "red", "blue"))
  }
  write.log("Index written: ", name, ".csv, ", name, ".pdf")
  if (s$coord_file != "") {
    coords <- read.coordinates(s$coord_file, s$sep.data)
    coords <- coords[match(colnames(index), coords$name), ]
    if (any(is.na(coords$name))) stop("Stations missing in the coordinates file: ",
                                      paste(colnames(index)[is.na(coords$name)], collapse = ", "))
    shape <- if (s$shape_file != "") rgdal::readOGR(s$shape_file, verbose = FALSE)
    extent <- if (is.null(shape)) c(range(coords$X), range(coords$Y)) else as.vector(t(sp::bbox(shape)))
    grid <- map.grid(extent)
    xs <- unique(grid$X)
    ys <- unique(grid$Y)
    grids <- sapply(which(window), function(m) {
      values <- index.grid(coords, index[m, ], grid, s$Interpolation, as.numeric(s$IDP))
      image(xs, ys, matrix(values, length(xs)), asp = 1, main = paste(name, label[m]), xlab = "X", ylab = "Y",
            col = hcl.colors(20, "RdBu"))
      if (!is.null(shape)) sp::plot(shape, add = TRUE)
      points(coords$X, coords$Y, pch = 19)
      values
    })
    write.log("Maps: ", sum(window), " months, ", s$Interpolation)
    if (s$Netcdf == "YES") {
      first <- which(window)[1]
      dims <- list(ncdf4::ncdim_def("X", "", xs), ncdf4::ncdim_def("Y", "", ys),
                   ncdf4::ncdim_def("time", paste0("months since ", label[first], "-01"), seq_len(sum(window)) - 1))
      variable <- ncdf4::ncvar_def(s$Index, "", dims, missval = -9999)
      nc <- ncdf4::nc_create(file.path(s$outputDir, paste0(name, ".nc")), variable)
      ncdf4::ncvar_put(nc, variable, array(grids, sapply(dims, function(d) d$len)))
      ncdf4::nc_close(nc)
      write.log("NetCDF written: ", name, ".nc")
    }
  }
  dev.off()
})
